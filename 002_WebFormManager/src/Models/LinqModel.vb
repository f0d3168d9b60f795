' Plain data classes with no behaviour. UserData holds an operator's id, name, role, creation date
' and disabled and lock flags. CommentData records one status change: old and new status codes and
' texts, a comment, its time and the operator.
Imports System
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web
Namespace Models
Public Class UserData
    Public Property OPERATOR_ID As String
    Public Property OPERATOR_NAME As String
    Public Property ROLE As String
    Public Property DATE_CREATED As DateTime
    Public Property DISABLED As Boolean
    Public Property LOCK As Boolean
End Class

Public Class CommentData
    Public Property SEQ_ID As Integer
    Public Property OLD_STATUS As Integer
    Public Property OLD_STATUS_TEXT As String
    Public Property NEW_STATUS As Integer
    Public Property NEW_STATUS_TEXT As String
    Public Property COMMENT As String
    Public Property CREATE_DATE As DateTime
    Public Property OPERATOR_ID As String
End Class
End Namespace
