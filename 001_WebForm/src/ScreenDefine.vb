Imports Microsoft.VisualBasic

''' <summary>
''' Page IDs kept in the session under sessionID_PID. They are compared as exact strings, so every
''' place that sets or checks one goes through these constants.
''' </summary>
Public Class ScreenDefine
    Public Const pageId_Entry As String = "PIDEntry"
    Public Const pageId_Confirm As String = "PIDCofirm"
    Public Const pageId_Thankyou As String = "PIDThankyou"

    Public Const sessionID_PID As String = "PID"
End Class
