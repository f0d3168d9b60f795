' Holds a query of RequestData rows plus the paging state for one page.
Namespace Models
Public Class DBModelRequestData
    Public Property RequestData As IQueryable(Of RequestData)
    Public Property CurrentPage As Integer
    Public Property HasPrevPage As Boolean
    Public Property HasNextPage As Boolean
End Class
End Namespace
