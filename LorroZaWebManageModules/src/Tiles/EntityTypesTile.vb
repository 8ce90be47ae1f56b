' Entity Types tile in the Object Model group; besides icon, label and description, it registers
' two client scripts, and GetScriptDictionary collects both from this tile.
Namespace Tiles
	Public Class EntityTypesTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "objects.png"
			MyBase.Label = "Entity Types"
			MyBase.Description = My.Resources.Resources.Module_EntityTypes_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("entity-types", "PDJS.Manage.EntityTypes.EntityTypesModule")
			MyBase.ModuleScripts.Add("entity-type", "PDJS.Manage.EntityType.EntityTypeModule")
		End Sub

		#End Region

	End Class
End Namespace
