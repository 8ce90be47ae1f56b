' Serializable list of saved job expressions, which JobSettingsServiceClient loads and saves as a
' whole.
Imports System.Runtime.Serialization

Namespace Jobs

	''' <summary>
	''' Represents a list of saved expressions.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Item")>
	Public NotInheritable Class JobExpressionCollection
		Inherits List(Of JobExpressionDTO)

		Public Sub New()

			MyBase.New()

		End Sub

		''' <summary>
		''' Copies the given expressions into a new list and keeps their order.
		''' </summary>
		Public Sub New(ByVal items As IEnumerable(Of JobExpressionDTO))

			MyBase.New(items)

		End Sub

	End Class

End Namespace
