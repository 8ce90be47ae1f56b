' Provides shared storage for query column trees: three ordered maps of columns, groups and joins,
' each keyed by the item's Id. Derived types fill them through the Add methods during
' construction. Callers read them back by id, as whole sequences, or through filtered views. The
' filtered properties, GetColumns and GetGroups return deferred LINQ queries, so they are
' re-evaluated on each enumeration and reflect items added later.
Imports Sydatra.Core.Collections

Namespace Queries
    Public MustInherit Class ColumnHierarchy
        Private ReadOnly _columns As ListMap(Of String, QueryColumn)
        Private ReadOnly _groups As ListMap(Of String, ColumnGroup)
        Private ReadOnly _joins As ListMap(Of String, QueryJoin)

        Default Public ReadOnly Property Column(ByVal id As String) As QueryColumn
            Get
                Return _columns.GetValue(id)
            End Get
        End Property
        Public ReadOnly Property FilterableColumns() As IEnumerable(Of QueryColumn)
            Get
                Return Columns.Where(Function(col) col.IsFilterable)
            End Get
        End Property
        Public ReadOnly Property KeyColumns() As IEnumerable(Of QueryColumn)
            Get
                Return Columns.Where(Function(col) col.IsKey)
            End Get
        End Property
        Public ReadOnly Property VisibleColumns() As IEnumerable(Of QueryColumn)
            Get
                Return Columns.Where(Function(col) col.IsVisible)
            End Get
        End Property

        Friend ReadOnly Property Columns() As IEnumerable(Of QueryColumn)
            Get
                Return _columns
            End Get
        End Property
        Friend ReadOnly Property FilterableStringColumns() As IEnumerable(Of QueryColumn)
            Get
                ' Keeps filterable columns whose FilterType is the String type itself.
                Return _columns.Where(Function(col) col.IsFilterable AndAlso col.FilterType.Equals(GetType(String)))
            End Get
        End Property
        Friend ReadOnly Property Group(ByVal id As String) As ColumnGroup
            Get
                Return _groups.GetValue(id)
            End Get
        End Property
        Friend ReadOnly Property Groups() As IEnumerable(Of ColumnGroup)
            Get
                Return _groups
            End Get
        End Property
        Friend ReadOnly Property Join(ByVal id As String) As QueryJoin
            Get
                Return _joins.GetValue(id)
            End Get
        End Property
        Friend ReadOnly Property Joins() As IEnumerable(Of QueryJoin)
            Get
                Return _joins
            End Get
        End Property

        Protected Sub New()
            ' Each map takes a selector that reads the key from the item's Id, so items are stored
            ' and looked up by that id.
            _columns = New ListMap(Of String, QueryColumn)(Function(v) v.Id)
            _groups = New ListMap(Of String, ColumnGroup)(Function(v) v.Id)
            _joins = New ListMap(Of String, QueryJoin)(Function(v) v.Id)
        End Sub

        Friend Sub AddColumn(ByVal item As QueryColumn)
            _columns.Add(item)
        End Sub
        Friend Sub AddColumns(ByVal items As IEnumerable(Of QueryColumn))
            For Each col In items
                AddColumn(col)
            Next
        End Sub
        Friend Sub AddGroup(ByVal item As ColumnGroup)
            _groups.Add(item)
        End Sub
        Friend Sub AddJoin(ByVal item As QueryJoin)
            _joins.Add(item)
        End Sub
        Friend Sub AddJoins(ByVal items As IEnumerable(Of QueryJoin))
            For Each jn In items
                AddJoin(jn)
            Next
        End Sub

        Friend Function GetColumns(ByVal entType As EntityType) As IEnumerable(Of QueryColumn)
            ' When entType is Nothing, the null-conditional passes Nothing as the custom id to
            ' each column's Matches.
            Return Columns.Where(Function(col) col.Matches(entType?.CustomId))
        End Function
        Friend Function GetGroups(ByVal depth As Integer, Optional ByVal entType As EntityType = Nothing, Optional ByVal isRef As Boolean = False) As IEnumerable(Of ColumnGroup)
            ' Group selection delegates to ColumnGroup.Matches with the same depth and reference
            ' flag for every group. Because isRef defaults to False, a group's IfRef setting only
            ' matters when the caller passes True.
            Return _groups.Where(Function(grp) grp.Matches(depth, entType?.CustomId, isRef))
        End Function
        Protected Overridable Sub Release()
            ' Only groups are cleared; columns and joins stay in place.
            _groups.Clear()
        End Sub
    End Class
End Namespace
