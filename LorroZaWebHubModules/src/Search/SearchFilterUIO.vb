Namespace Search
    ''' <summary>
    ''' One filter offered beside the search results; mapped from SearchFilterDTO by name.
    ''' </summary>
    Public NotInheritable Class SearchFilterUIO
        Public Property ID As Integer?
        Public Property Icon As String
        Public Property Name As String
    End Class
End Namespace
