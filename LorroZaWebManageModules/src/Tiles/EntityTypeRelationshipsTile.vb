' Entity Type Relationships tile in the Object Model group; Initialize supplies icon, label and
' resource description, and RegisterScripts adds the single relationships client script.
Namespace Tiles
	Public Class EntityTypeRelationshipsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "elements_hierarchy.png"
			MyBase.Label = "Entity Type Relationships"
			MyBase.Description = My.Resources.Resources.Module_EntityTypeRelationships_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("entity-type-relationships", "PDJS.Manage.EntityTypes.Relationships.RelationshipsModule")
		End Sub

		#End Region

	End Class
End Namespace
