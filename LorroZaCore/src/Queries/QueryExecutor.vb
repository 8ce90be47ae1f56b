' Serves as the base for executors that turn a query into a result of type T. Subclasses rewrite
' the SQL parts, map a single-row find and post-process the selected rows, all working from their
' own copy of the columns.
Imports NHibernate
Imports Sydatra.Data
Imports Sydatra.Data.Entities

Namespace Queries

    ''' <summary>
    ''' Represents a query executor of a particular result type
	''' </summary>
	Friend MustInherit Class QueryExecutor(Of T)
        Protected ReadOnly cols As ColumnExpressionCollection
        Protected ReadOnly isMax As Boolean

        Friend Sub New(ByVal cols As IEnumerable(Of ColumnExpression), ByVal isMax As Boolean)
            ' Each column is cloned, so this executor holds its own column copies rather than the
            ' caller's instances.
            Me.cols = New ColumnExpressionCollection()
            For Each col As ColumnExpression In cols
                Me.cols.Add(col.Clone())
            Next
            Me.isMax = isMax
        End Sub

        Protected MustOverride Function UpdateSQL(ByVal parts As String()) As String
        Protected MustOverride Function ProcessFind(ByVal q As ISQLQuery, ByVal t As System.Type) As T

		Protected Overridable Function ProcessSelect(ByVal list As IList(Of Object())) As IList(Of Object())
            Return Nothing
        End Function

    End Class

End Namespace
