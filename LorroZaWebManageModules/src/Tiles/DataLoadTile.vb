' Data Load tile in the Entities group: Initialize sets icon, label and resource description, and
' RegisterScripts adds one client script.
Namespace Tiles
	Public Class DataLoadTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "spreadsheet_data.png"
			MyBase.Label = "Data Load"
			MyBase.Description = My.Resources.Resources.Module_DataLoad_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("data-load", "PDJS.Manage.DataLoad.DataLoadModule")
		End Sub

		#End Region

	End Class
End Namespace
