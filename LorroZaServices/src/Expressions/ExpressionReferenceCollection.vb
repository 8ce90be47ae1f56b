' Serializable list of expression references, each element written under the item name Expression.
' One constructor copies an existing sequence into the list.
Imports System.Runtime.Serialization

Namespace Expressions
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Expression")>
	Public NotInheritable Class ExpressionReferenceCollection
		Inherits List(Of ExpressionReferenceDTO)

		Public Sub New()

		End Sub

		Public Sub New(items As IEnumerable(Of ExpressionReferenceDTO))
			MyBase.New(items)
		End Sub

	End Class
End Namespace
