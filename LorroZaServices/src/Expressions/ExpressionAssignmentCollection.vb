' Serializable list of folder-to-expression assignments. The second constructor copies an existing
' sequence into a new list.
Imports System.Runtime.Serialization

Namespace Expressions
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ExpressionAssignmentCollection
		Inherits List(Of ExpressionAssignmentDTO)

		Public Sub New()

		End Sub

		Public Sub New(items As IEnumerable(Of ExpressionAssignmentDTO))
			MyBase.New(items)
		End Sub

	End Class
End Namespace
