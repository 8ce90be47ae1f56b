' Entity Management tile in the Entities group; whether it loads depends on a call to the entity
' type service.
Imports LorroZa.Services.EntityTypes

Namespace Tiles
	Public Class EntityManagementTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "objects_tool.png"
			MyBase.Label = "Entity Management"
			MyBase.Description = My.Resources.Resources.Module_EntityManagement_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("entity-management", "PDJS.Manage.Entities.EntitiesModule")
		End Sub

		''' <summary>
		''' Creates a fresh service client on each call and returns the Data flag of
		''' CanManageEntities as it arrives.
		''' </summary>
		Public Overrides Function MeetsLoadConditions() As Boolean
			Return DirectCast(New EntityTypeServiceClient(), IEntityTypeService).CanManageEntities().Data
		End Function

		#End Region

	End Class
End Namespace
