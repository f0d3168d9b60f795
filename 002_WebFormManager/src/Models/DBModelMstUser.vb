' Holds a query of UserData rows plus the paging state for one page.
Namespace Models
Public Class DBModelMstUser
    Public Property UserData As IQueryable(Of UserData)
    Public Property CurrentPage As Integer
    Public Property HasPrevPage As Boolean
    Public Property HasNextPage As Boolean
End Class
End Namespace
