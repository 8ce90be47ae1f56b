' Resources tile, last in the Views and Reports group; it sets icon, label and description and
' registers two client scripts, which GetScriptDictionary collects as separate entries.
Namespace Tiles
	Public Class ResourcesTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "folders.png"
			MyBase.Label = "Resources"
			MyBase.Description = My.Resources.Resources.Module_Resources_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("resources", "PDJS.Manage.Resources.ResourcesModule")
			MyBase.ModuleScripts.Add("resources-editor", "PDJS.Manage.Resources.Editor.EditorModule")
		End Sub

		#End Region


	End Class
End Namespace
