' Client proxy for the relationship service. Each method sends its arguments by name through the
' inherited Invoke and returns the response it gets back.
Imports Sydatra.Services

Namespace EntityTypes

	Public NotInheritable Class RelationshipServiceClient
		Inherits ServiceClient(Of IRelationshipService)
		Implements IRelationshipService

		''' <summary>
		''' Because the arguments are named, parentID and childID bind by name rather than by
		''' position, so parent and child cannot be swapped.
		''' </summary>
		Public Function AddRelationship(ByVal parentID As Integer, ByVal childID As Integer) As ServiceResponse Implements IRelationshipService.AddRelationship
			Return Invoke(
				Function(service) service.AddRelationship(
					parentID:=parentID,
					childID:=childID
				)
			)
		End Function

		Public Function DeleteRelationship(ByVal parentID As Integer, ByVal childID As Integer) As ServiceResponse Implements IRelationshipService.DeleteRelationship
			Return Invoke(
				Function(service) service.DeleteRelationship(
					parentID:=parentID,
					childID:=childID
				)
			)
		End Function

		''' <summary>
		''' Returns the relationships of one type, where GetRelationshipTree takes no argument and
		''' returns a node collection.
		''' </summary>
		Public Function GetRelationships(ByVal typeID As Integer) As ServiceResponse(Of EntityTypeRelationships) Implements IRelationshipService.GetRelationships
			Return Invoke(
				Function(service) service.GetRelationships(
					typeID:=typeID
				)
			)
		End Function

		Public Function GetRelationshipTree() As ServiceResponse(Of EntityTypeNodeCollection) Implements IRelationshipService.GetRelationshipTree
			Return Invoke(
				Function(service) service.GetRelationshipTree(
				)
			)
		End Function

	End Class

End Namespace
