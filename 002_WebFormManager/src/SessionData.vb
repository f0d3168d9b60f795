Imports System.Web.Mvc

''' <summary>
''' Values entered on a screen and kept in the session until its confirm step saves them.
''' </summary>
Public Class PasswordChangeData
    Public Property OPERATOR_ID As String
    Public Property PASSWORD As String
End Class

Public Class StatusUpdateData
    Public Property SEQ_ID As Integer
    Public Property OLD_STATUS As Integer
    Public Property NEW_STATUS As Integer
    Public Property COMMENT As String
End Class

''' <summary>
''' ROLE is keyed by role name with a Boolean for each role; ROLE_LIST is the same roles as the
''' check boxes of the edit form.
''' </summary>
Public Class EditUserData
    Public Property OPERATOR_ID As String
    Public Property OPERATOR_NAME As String
    Public Property DISABLED As Boolean
    Public Property LOCK As Boolean
    Public Property ROLE As Hashtable
    Public Property ROLE_LIST As List(Of SelectListItem)
End Class

Public Class NewUserData
    Public Property OPERATOR_ID As String
    Public Property OPERATOR_NAME As String
    Public Property PASSWORD As String
    Public Property ROLE As Hashtable
End Class
