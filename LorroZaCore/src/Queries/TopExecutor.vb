Imports NHibernate
Imports LorroZa.Core.Queries

Namespace Queries
	''' <summary>
	''' Executes a query where the record is limited to the maximum group-by value,
	''' e.g. latest entry per-job.  These rows are mapped to QueryTopItem classes
	''' </summary>
    Friend Class TopExecutor
        Inherits QueryExecutor(Of QueryTopItem)

        ''' <summary>
        ''' isMax and the columns go to QueryExecutor, which passes each column through Clone() into
        ''' its own collection.
        ''' </summary>
        Friend Sub New(ByVal cols As IEnumerable(Of ColumnExpression), ByVal isMax As Boolean)
            MyBase.New(cols, isMax)
        End Sub

        Protected Overrides Function UpdateSQL(ByVal parts As String()) As String

            Return Nothing

        End Function

        Protected Overrides Function ProcessFind(ByVal q As ISQLQuery, ByVal t As System.Type) As QueryTopItem

            Return Nothing

        End Function

        ''' <summary>
        ''' Rows are returned as they came in, with no filtering or reshaping.
        ''' </summary>
        Protected Overrides Function ProcessSelect(ByVal list As IList(Of Object())) As IList(Of Object())

            Return list

        End Function

    End Class

End Namespace
