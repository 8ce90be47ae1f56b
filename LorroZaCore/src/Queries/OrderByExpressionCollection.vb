Namespace Queries
	''' <summary>
	''' Represents a c order-by expression collection in a query
	''' </summary>
	Public NotInheritable Class OrderByExpressionCollection
		Inherits System.Collections.ObjectModel.Collection(Of OrderByExpression)

	End Class

End Namespace
