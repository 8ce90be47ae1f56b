' List Data Extensions tile in the Data Model group; it registers the same DataModelModule name as
' PropertyDataTile, paired with a different key.
Namespace Tiles
	Public Class ListDataTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "tables.png"
			MyBase.Label = "List Data Extensions"
			MyBase.Description = My.Resources.Resources.Module_ListData_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("data-model-list", "PDJS.Manage.DataModel.DataModelModule")
		End Sub

		#End Region

	End Class
End Namespace
