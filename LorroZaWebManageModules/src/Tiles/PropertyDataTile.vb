' Property Data Extensions tile, first in the Data Model group; it shares the DataModelModule name
' and icon with ListDataTile but registers it under a different key.
Namespace Tiles
	Public Class PropertyDataTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "tables.png"
			MyBase.Label = "Property Data Extensions"
			MyBase.Description = My.Resources.Resources.Module_PropertyData_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("data-model-properties", "PDJS.Manage.DataModel.DataModelModule")
		End Sub

		#End Region

	End Class
End Namespace
