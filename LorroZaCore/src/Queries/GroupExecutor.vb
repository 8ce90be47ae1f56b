Imports NHibernate
Imports LorroZa.Core.Queries

Namespace Queries
	''' <summary>
	''' Executes a query with a group by, producing groups of records related 
	''' to a single key.  These groups are mapped to QueryGroup classes
	''' </summary>
	Friend Class GroupExecutor
        Inherits QueryExecutor(Of QueryGroup)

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

		Protected Overrides Function ProcessFind(ByVal q As ISQLQuery, ByVal t As System.Type) As QueryGroup

			Return Nothing

		End Function

		Protected Overrides Function ProcessSelect(ByVal list As IList(Of Object())) As IList(Of Object())

			Return list

		End Function

	End Class

End Namespace
