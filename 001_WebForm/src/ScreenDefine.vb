Imports Microsoft.VisualBasic

''' <summary>
''' These values are compared as exact strings, so changing one means changing every place that
''' reads it.
''' </summary>
Public Class ScreenDefine
    Public Const pageId_Entry As String = "PIDEntry"
    Public Const pageId_Confirm As String = "PIDCofirm"
    Public Const pageId_Thankyou As String = "PIDThankyou"

    Public Const sessionID_PID As String = "PID"
End Class
