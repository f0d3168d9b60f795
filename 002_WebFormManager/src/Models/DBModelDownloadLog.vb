' Holds a query of DownloadLog rows plus the paging state for one page.
Namespace Models
Public Class DBModelDownloadLog
    Public Property DownloadLog As IQueryable(Of DownloadLog)
    Public Property CurrentPage As Integer
    Public Property HasPrevPage As Boolean
    Public Property HasNextPage As Boolean
End Class
End Namespace
