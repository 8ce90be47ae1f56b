' Serializable list of folder expression assignments that can be created empty or filled by
' copying from any enumerable of assignment DTOs.
Imports System.Runtime.Serialization

Namespace Tags

	<CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ExpressionAssignmentCollection
		Inherits List(Of ExpressionAssignmentDTO)

		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(items As IEnumerable(Of ExpressionAssignmentDTO))
			MyBase.New(items)
		End Sub

	End Class

End Namespace
