' Holds a query of LoginLog rows plus the paging state for one page.
Namespace Models
Public Class DBModelLoginLog
    Public Property LoginLog As IQueryable(Of LoginLog)
    Public Property CurrentPage As Integer
    Public Property HasPrevPage As Boolean
    Public Property HasNextPage As Boolean
End Class
End Namespace
