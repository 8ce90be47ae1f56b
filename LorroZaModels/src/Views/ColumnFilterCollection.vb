' Wraps the view design's column filters, converting between the FilterModel used by callers and
' the stored ViewFilter. Every call goes straight to ViewState.Design.ColumnFilters, so changes
' act on the shared view state the collection was built with.
Imports LorroZa.Core.Queries

Namespace Views

    Public Class ColumnFilterCollection

        Private Property ViewState As ViewState

        Public Sub New(state As ViewState)
            ViewState = state
        End Sub

        Public Sub Add(item As FilterModel)
            ViewState.Design.ColumnFilters.Add(FilterModel.FromModelToFilter(item))
        End Sub

        Public Sub Remove(id As String)
            ViewState.Design.ColumnFilters.Remove(id)
        End Sub

        Public Sub Clear()
            ViewState.Design.ColumnFilters.Clear()
        End Sub

        ''' <summary>
        ''' Never returns Nothing: when no stored filter has the id, the result is a new model
        ''' holding only that id, with every other field left at its default.
        ''' </summary>
        Public Function Find(id As String) As FilterModel
            Dim filter As FilterModel = Nothing
            Dim viewFilter As ViewFilter = ViewState.Design.ColumnFilters.Filter(id)

            If viewFilter Is Nothing Then
                filter = New FilterModel With {.id = id}
            Else
                filter = New FilterModel(viewFilter)
            End If

            Return filter
        End Function

    End Class


End Namespace
