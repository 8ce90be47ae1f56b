' Client proxy for the entity type service. Each method meets the IEntityTypeService contract by
' passing the inherited Invoke a lambda that calls the same operation on the service, with the
' arguments given by name, and returns Invoke's result. The class keeps no state of its own and
' checks no input, so Nothing or out-of-range values reach the service exactly as given.
Imports Sydatra.Services
Imports LorroZa.Services.Security

Namespace EntityTypes

	Public NotInheritable Class EntityTypeServiceClient
		Inherits ServiceClient(Of IEntityTypeService)
		Implements IEntityTypeService

		''' <summary>
		''' The response carries a nullable Integer, the same type as EntityTypeDTO.ID.
		''' </summary>
		Public Function AddEntityType(ByVal type As EntityTypeDTO) As ServiceResponse(Of Integer?) Implements IEntityTypeService.AddEntityType
			Return Invoke(
				Function(service) service.AddEntityType(
					type:=type
				)
			)
		End Function

		''' <summary>
		''' Only the ID is sent, not a whole EntityTypeDTO.
		''' </summary>
		Public Function DeleteEntityType(ByVal typeID As Integer) As ServiceResponse Implements IEntityTypeService.DeleteEntityType
			Return Invoke(
				Function(service) service.DeleteEntityType(
					typeID:=typeID
				)
			)
		End Function

		Public Function GetEntityTypeName(ByVal typeID As Integer) As ServiceResponse(Of String) Implements IEntityTypeService.GetEntityTypeName
			Return Invoke(
				Function(service) service.GetEntityTypeName(
					typeID:=typeID
				)
			)
		End Function

		Public Function LoadEntityType(ByVal typeID As Integer) As ServiceResponse(Of EntityTypeDTO) Implements IEntityTypeService.LoadEntityType
			Return Invoke(
				Function(service) service.LoadEntityType(
					typeID:=typeID
				)
			)
		End Function

		''' <summary>
		''' Unlike AddEntityType, the response has no payload.
		''' </summary>
		Public Function SaveEntityType(ByVal type As EntityTypeDTO) As ServiceResponse Implements IEntityTypeService.SaveEntityType
			Return Invoke(
				Function(service) service.SaveEntityType(
					type:=type
				)
			)
		End Function

		Public Function CanManageEntities() As ServiceResponse(Of Boolean) Implements IEntityTypeService.CanManageEntities
			Return Invoke(
				Function(service) service.CanManageEntities(
				)
			)
		End Function

		''' <summary>
		''' ListExplorable and ListManageable take no filter and return the same
		''' EntityTypeCollection type.
		''' </summary>
		Public Function ListExplorable() As ServiceResponse(Of EntityTypeCollection) Implements IEntityTypeService.ListExplorable
			Return Invoke(
				Function(service) service.ListExplorable(
				)
			)
		End Function

		Public Function ListManageable() As ServiceResponse(Of EntityTypeCollection) Implements IEntityTypeService.ListManageable
			Return Invoke(
				Function(service) service.ListManageable(
				)
			)
		End Function

		''' <summary>
		''' Returns the same PermissionCollection type as EntityTypeDTO.Permissions.
		''' </summary>
		Public Function ListPermissions() As ServiceResponse(Of PermissionCollection) Implements IEntityTypeService.ListPermissions
			Return Invoke(
				Function(service) service.ListPermissions(
				)
			)
		End Function

		''' <summary>
		''' The search text is passed on unchanged, including an empty string or Nothing.
		''' </summary>
		Public Function Query(ByVal text As String) As ServiceResponse(Of EntityTypeResults) Implements IEntityTypeService.Query
			Return Invoke(
				Function(service) service.Query(
					text:=text
				)
			)
		End Function

	End Class

End Namespace
