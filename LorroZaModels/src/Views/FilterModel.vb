' Maps view filters to and from a serializable model with lowercase member names, and lists the
' search targets a request can address.
Imports LorroZa.Core.Queries

Namespace Views
    Public Class FilterModel
        Public Property id As String
        Public Property name As String
        Public Property [operator] As Integer = 0
        Public Property value As String
        Public Property verse As String
        Public Property enabled As Boolean = True

        Sub New()

        End Sub

        Sub New(ByVal filter As ViewFilter)
            Me.enabled = filter.IsEnabled
            Me.id = filter.Id
            Me.name = filter.Name
            Me.[operator] = filter.Operator
            Me.value = filter.Value
            Me.verse = filter.Verse
        End Sub

        ''' <summary>
        ''' Builds a filter from the model's id, operator, value, verse and enabled flag. Name is
        ''' not passed, so it is not carried back.
        ''' </summary>
        Public Shared Function FromModelToFilter(model As FilterModel) As ViewFilter
            Return New ViewFilter(model.id, model.[operator], model.value, model.verse, model.enabled)
        End Function
    End Class

    Public Enum SearchTarget
        BoundsColumns = 1
        BoundsFilters = 2
        DesignColumns = 3
        DesignFilters = 4
        SearchableColumns = 5
        AnchorPath = 6
    End Enum
End Namespace
