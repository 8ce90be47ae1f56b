' Carries the parameters for Finder searches: paging and sort info, term, depth, target and
' strings to exclude.
Namespace Views
    Public Class FindViewComponentsArgs
        Public Property info As PageAndSortInfo
        Public Property term As String
        Public Property depth As Integer = 0
        Public Property target As SearchTarget
        Public Property exclude As ISet(Of String) = New HashSet(Of String)
    End Class
End Namespace
