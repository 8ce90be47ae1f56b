' Selection Lists tile, last in the Data Model group; Initialize sets icon, label and resource
' description, and RegisterScripts adds one client script.
Namespace Tiles
	Public Class SelectionListsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "radio_button_group.png"
			MyBase.Label = "Selection Lists"
			MyBase.Description = My.Resources.Resources.Module_SelectionLists_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("selection-lists", "PDJS.Manage.DataModel.SelectionLists.SelectionListsModule")
		End Sub

		#End Region

	End Class
End Namespace
