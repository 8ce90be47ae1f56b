' Specialises the column executor for paged queries, always passing true for the base class's
' allow-empty flag.
Imports NHibernate
Imports LorroZa.Core.Queries

Namespace Queries
	Friend Class PagedExecutor
		Inherits ColumnExecutor

		Friend Sub New(ByVal cols As IEnumerable(Of ColumnExpression), ByVal isMax As Boolean)
			MyBase.New(cols, isMax, True)
		End Sub

		Friend ReadOnly Property PageSize As Integer
		Friend ReadOnly Property PageIndex As Integer

	End Class

End Namespace
