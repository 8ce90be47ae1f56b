' Wraps one ViewState for the view screens, translating between client models and the state's
' bounds, design, anchor and sort structures, and running queries against it. Setters replace the
' stored structures, getters rebuild models from them, and filter trees are converted recursively
' by SetFilters and AddCondition. ExecuteQuery writes sort and page into the state and saves it
' before building the query; ExecuteAdHocQuery applies the same sort and page without saving.
' Finder and ColumnFilters are created lazily from the current state.
#Region " Imports "

Imports LorroZa.Core.Queries
Imports LorroZa.Web
Imports System.IO

#End Region

Namespace Views

    Public Class ViewStateModel

#Region " Private Members "

        Private _finder As Finder = Nothing
        Private _columnFilters As ColumnFilterCollection = Nothing

#End Region

        Sub New(ByVal state As ViewState)

            '*******************************************************************
            ' Load the state
            '*******************************************************************
            If (state Is Nothing) Then
                ' A missing state is reported through RuleViolationManager before any of its
                ' members is read.
                RuleViolationManager.Throw("View not found.")
            End If

            ViewState = state
            Me.ViewStateId = ViewState.ViewStateId

            Me.IsAnchorable = ViewState.IsEntTypeTargetable

        End Sub

        Public Sub New(ByVal stateId As ViewStateId)

            '*******************************************************************
            ' Create the state based on the id.
            '*******************************************************************
            ViewState = stateId.GetViewState
            Me.ViewStateId = ViewState.ViewStateId

            Me.IsAnchorable = ViewState.IsEntTypeTargetable

        End Sub

#Region " Properties "

        Public Property IsAnchorable As Boolean

        Public Property ViewState As ViewState

        Public Property ViewStateId As String

        Public ReadOnly Property Finder As Finder
            Get
                ' Created on first read and cached, so assigning a different ViewState later does
                ' not rebuild it; the same holds for ColumnFilters.
                _finder = If(_finder, New Finder(ViewState))
                Return _finder
            End Get
        End Property

        Public ReadOnly Property ColumnFilters As ColumnFilterCollection
            Get
                _columnFilters = If(_columnFilters, New ColumnFilterCollection(ViewState))
                Return _columnFilters
            End Get
        End Property

#End Region

#Region " Public Methods "

        Public Sub Revert()
            ViewState.Revert()
        End Sub

        Public Sub RevertToSource()
            ViewState.RevertToSource()
        End Sub

        Public Sub Save()
            ViewState.Save()
        End Sub

        Public Sub Commit()
            ViewState.Commit()
        End Sub

#Region " Configuration End Points "

        Public Sub SetBoundsColumns(ByVal columns As List(Of ViewBoundsColumnModel))

            ' Clearing first makes this a full replacement; columns must not be Nothing, and an
            ' empty list leaves no bounds columns.
            ViewState.Bounds.Columns.Clear()

            For Each column As ViewBoundsColumnModel In columns
                ViewState.Bounds.Columns.Add(New ViewBoundsColumn(column.ID, column.Name))
            Next

        End Sub

        Public Sub SetDesignColumns(ByVal columns As List(Of ViewDesignColumnModel))

            ' Design columns go through a single Update call rather than the clear-and-add used
            ' for bounds and search columns; only ID and Name are carried over from each model.
            ViewState.Design.Columns.Update(columns.Select(Function(item) New ViewDesignColumn(item.ID, item.Name)).ToList)

        End Sub

        Public Sub SetBoundsFilters(ByVal condition As ConditionModel)

            ' Nothing clears the filters and adds nothing; SetFilters appends, so the clear is
            ' what keeps old filters from surviving.
            ViewState.Bounds.Condition.Clear()

            If (condition IsNot Nothing) Then
                SetFilters(ViewState.Bounds.Condition, condition)
            End If

        End Sub

        Public Sub SetDesignFilters(ByVal condition As ConditionModel)

            ViewState.Design.Condition.Clear()

            If (condition IsNot Nothing) Then
                SetFilters(ViewState.Design.Condition, condition)
            End If

        End Sub

        Public Sub SetSearchableColumns(ByVal columns As List(Of ViewSearchColumnModel))

            ViewState.Bounds.SearchColumns.Clear()

            For Each column As ViewSearchColumnModel In columns
                ViewState.Bounds.SearchColumns.Add(New ViewSearchColumn(column.ID))
            Next

        End Sub

        Public Function GetBoundsFilters() As ConditionModel

            Dim condition As ConditionModel = Nothing

            ' An empty root yields Nothing, matching SetBoundsFilters(Nothing); the root's
            ' operator and enabled flag are not returned in that case.
            If ViewState.Bounds.Condition.Conditions.Count > 0 OrElse ViewState.Bounds.Condition.Filters.Count > 0 Then
                condition = AddCondition(ViewState.Bounds.Condition)
            End If

            Return condition

        End Function

        Public Function GetDesignFilters() As ConditionModel

            Dim condition As ConditionModel = Nothing

            If ViewState.Design.Condition.Conditions.Count > 0 OrElse ViewState.Design.Condition.Filters.Count > 0 Then
                condition = AddCondition(ViewState.Design.Condition)
            End If

            Return condition

        End Function

        Public Function GetBoundsColumns() As List(Of ViewBoundsColumnModel)
            Return ViewState.Bounds.Columns.Select(Function(item) New ViewBoundsColumnModel(item)).ToList
        End Function

        Public Function GetDesignColumns() As List(Of ViewDesignColumnModel)
            Return ViewState.Design.Columns.Select(Function(item) New ViewDesignColumnModel(item)).ToList
        End Function

        Public Function GetSearchableColumns() As List(Of ViewSearchColumnModel)
            Return ViewState.Bounds.SearchColumns.Select(Function(item) New ViewSearchColumnModel(item)).ToList
        End Function

#End Region

        Public Sub SetColumnWidth(ByVal id As String, ByVal width As Integer)

            ' Unknown ids are ignored.
            Dim column As ViewDesignColumn = ViewState.Design.Columns.Column(id)

            If column IsNot Nothing Then
                column.Width = width
            End If

        End Sub

        Public Sub MoveColumn(ByVal id As String, ByVal index As Integer)

            ViewState.Design.Columns.Move(id, index)

        End Sub

        Public Sub InsertDesignColumns(ByVal insert As List(Of String), ByVal columnId As String, ByVal insertAfter As Boolean)

            ' Each id is placed relative to the same columnId and gets a Nothing name; a Nothing
            ' list changes nothing.
            If insert IsNot Nothing Then
                For Each item As String In insert
                    If insertAfter Then
                        ViewState.Design.Columns.InsertAfter(columnId, New ViewDesignColumn(item, Nothing))
                    Else
                        ViewState.Design.Columns.InsertBefore(columnId, New ViewDesignColumn(item, Nothing))
                    End If
                Next
            End If

        End Sub

        Public Sub RemoveDesignColumn(ByVal id As String)

            ' Removing the id from column filters and sort order as well keeps neither referring
            ' to a column that is no longer shown.
            ViewState.Design.Columns.Remove(id)
            ViewState.Design.ColumnFilters.Remove(id)
            ViewState.Design.OrderBy.Remove(id)

        End Sub

        Public Function GetConfiguration() As ViewConfgurationModel
            Return New ViewConfgurationModel(ViewState)
        End Function

        Public Function Export(ByVal contextualFilters As List(Of ContextFilterModel), ByVal format As Boolean, ByVal title As String) As System.IO.MemoryStream

            ' No search term, paging or sort update is applied, and the state is not saved; only
            ' the contextual filters are added to the query.
            Dim query As Query = ViewState.CreateQuery(Nothing)
            ApplyContextualFilters(query, contextualFilters)

            Return ViewState.Export(query, format, title)

        End Function

        Public Sub SetAnchor(ByVal info As AnchorInfo)

            ViewState.Bounds.Anchor.Clear()

            '*******************************************************************
            ' Set the entity types targets
            '*******************************************************************
            For Each entityType As AnchorTargetModel In info.EntityTypes
                ' Each entity type becomes one anchor node built from its targets.
                ViewState.Bounds.Anchor.Add(New QueryAnchor.Node(entityType.Targets))
            Next

            '*******************************************************************
            ' Set the document types, if applicable
            '*******************************************************************
            If ViewState.LoadPalette().IsDocTypeTargetable Then
                ViewState.Bounds.Anchor.DocTypes.Clear()

                For Each item In info.DocumentTypes
                    ViewState.Bounds.Anchor.DocTypes.Add(item)
                Next
            End If

        End Sub

        Public Function ExecuteQuery(ByVal info As PageAndSortInfo, Optional ByVal contextualFilters As List(Of ContextFilterModel) = Nothing) As QueryResultInfo

            Dim query As Query = Nothing, result As QueryResult = Nothing

            ' Sort and page are written into the state and saved before the query is created from
            ' it, so the stored view keeps the last sort and page.
            ApplySortAndPageIndex(info)

            ViewState.Save()

            query = ViewState.CreateQuery(info.SearchTerm)

            ApplyContextualFilters(query, contextualFilters)
            ' Page is 1-based while Execute takes a 0-based index, so page 3 with Take 20 calls
            ' Execute(2, 20); Page must have a value here even though ApplySortAndPageIndex
            ' tolerates its absence.
            result = query.Execute(info.Page.Value - 1, info.Take)

            Return New QueryResultInfo(ViewState, query, result)

        End Function

        Public Function ExecuteAdHocQuery(ByVal info As PageAndSortInfo, ByVal adhoc As AdHocQuery) As QueryResultInfo

            Dim query As Query = Nothing, result As QueryResult = Nothing

            ' A Nothing ad hoc query is swapped for an empty one so the filter calls below have an
            ' object to read from.
            If adhoc Is Nothing Then
                adhoc = New AdHocQuery
            End If

            ' The sort and page change the state in memory only, since this path never calls Save.
            ApplySortAndPageIndex(info)

            query = ViewState.CreateQuery(info.SearchTerm)

            ' Column filters go in before contextual ones.
            ApplyAdHocColumnFilters(query, adhoc.Filters.Column)
            ApplyContextualFilters(query, adhoc.Filters.Context)

            result = query.Execute(info.Page.Value - 1, info.Take)

            Return New QueryResultInfo(ViewState, query, result)

        End Function

#End Region

#Region " Private Methods "

        Private Sub SetFilters(ByVal source As ViewCondition, ByVal model As ConditionModel)

            Dim target As ViewCondition = Nothing, filter As ViewFilter = Nothing

            ' Only the exact text OR selects Or; any other type, including lowercase or Nothing,
            ' gives And.
            source.Operator = If(model.Type = "OR", LogicalOperator.Or, LogicalOperator.And)
            source.IsEnabled = model.Enabled

            For Each item In model.Conditions
                ' Child conditions start as And, and the recursive call then sets their operator
                ' and enabled flag from the model.
                target = New ViewCondition(LogicalOperator.And)
                target.IsEnabled = item.Enabled

                source.Conditions.Add(target)

                SetFilters(target, item)
            Next

            For Each item In model.Filters
                filter = New ViewFilter(item.id, item.operator, item.value, item.verse, item.enabled)

                source.Filters.Add(filter)
            Next

        End Sub

        Private Function AddCondition(ByVal parent As ViewCondition) As ConditionModel

            Dim filter As FilterModel = Nothing, model As New ConditionModel

            ' This is the reverse mapping of SetFilters: And becomes AND and any other operator
            ' becomes OR, with child conditions converted recursively.
            model.Type = If(parent.Operator = LogicalOperator.And, "AND", "OR")
            model.Enabled = parent.IsEnabled

            For Each item In parent.Conditions
                model.Conditions.Add(AddCondition(item))
            Next

            For Each item In parent.Filters
                filter = New FilterModel(item)
                filter.name = item.Name

                model.Filters.Add(filter)
            Next

            Return model

        End Function

        Private Shared Sub ApplyAdHocColumnFilters(ByVal query As Query, ByVal filters As List(Of FilterModel))

            ' filters must not be Nothing here, unlike the contextual list, which is checked.
            For Each item In filters
                ApplyAdHocColumnFilter(query, item)
            Next

        End Sub

        Private Shared Sub ApplyAdHocColumnFilter(ByVal query As Query, ByVal filter As FilterModel)

            Dim column As QueryColumn = query.Palette.Column(filter.id)
            Dim expression As FilterExpression = Nothing

            ' A column id missing from the palette, or a column that yields no expression, adds no
            ' filter.
            If column IsNot Nothing Then
                expression = column.CreateFilter(filter.operator, filter.value)
            End If

            If expression IsNot Nothing Then
                query.Filters.Add(expression)
            End If

        End Sub

        Private Shared Sub ApplyContextualFilters(ByVal query As Query, Optional ByVal filters As List(Of ContextFilterModel) = Nothing)

            If filters IsNot Nothing Then
                For Each item In filters
                    ApplyContextFilter(query, item)
                Next
            End If

        End Sub

        Private Shared Sub ApplyContextFilter(ByVal query As Query, ByVal filter As ContextFilterModel)

            Dim factory As ContextFilterFactory = query.Palette.Filter(filter.ID)
            Dim expression As FilterExpression = Nothing

            ' Unknown filter ids, or a factory returning no expression, are skipped silently.
            If factory IsNot Nothing Then
                expression = factory.CreateFilter(filter.Params)
            End If

            If expression IsNot Nothing Then
                query.Filters.Add(expression)
            End If

        End Sub

        Private Sub ApplySortAndPageIndex(ByVal info As PageAndSortInfo)

            Dim viewOrderCollection As ViewOrderCollection = ViewState.Design.OrderBy, order As OrderDirection = OrderDirection.Ascending

            ' The stored sort is rebuilt from scratch on each call.
            viewOrderCollection.Clear()

            For Each sort In info.Sort
                order = OrderDirection.Ascending

                ' Only the exact lowercase text desc is descending; the direction is reset for
                ' each entry so one descending sort does not carry into the next.
                If sort.dir = "desc" Then order = OrderDirection.Descending

                viewOrderCollection.Add(New ViewOrder(sort.field, order))
            Next

            viewOrderCollection = Nothing

            ' The 1-based page is stored as given, with 0 when none is sent; for page 3, PageIndex
            ' becomes 3 while the query runs with index 2.
            ViewState.PageIndex = If(info.Page.HasValue, info.Page.Value, 0)

        End Sub

#End Region

    End Class

End Namespace
