''' <summary>
''' The logged-on operator, kept in Session("AccountInfo"). ROLE holds every role name of dbo.MstRole,
''' True for the roles mapped to this operator.
''' </summary>
Public Class AccountInfo
    Public Property IsLogin As Boolean
    Public Property OPERATOR_ID As String
    Public Property OPERATOR_NAME As String
    Public Property LAST_LOGIN_DATE As Nullable(Of Date)
    Public Property LAST_LOGIN_DATE2 As Nullable(Of Date)
    Public Property LAST_PASSWORD_CHANGE As Date
    Public Property ROLE As New Dictionary(Of String, Boolean)
End Class
