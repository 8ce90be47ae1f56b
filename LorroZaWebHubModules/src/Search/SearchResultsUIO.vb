' A page of search results with the keyword, filters, selected filter and paging totals; both
' lists start empty rather than Nothing.
Namespace Search
    Public NotInheritable Class SearchResultsUIO
        Public Property Keyword As String
        Public Property FilterId As Integer?
        Public Property Filters As New List(Of SearchFilterUIO)
        Public Property Results As New List(Of SearchResultUIO)
        Public Property PageIndex As Integer
        Public Property TotalPages As Integer
        Public Property TotalResults As Integer
    End Class
End Namespace
