' Maintenance Mode tile in the System group: Initialize fills icon, label and resource
' description, and RegisterScripts adds one client script.
Namespace Tiles
	Public Class MaintenanceModeTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "construction_barrier.png"
			MyBase.Label = "Maintenance Mode"
			MyBase.Description = My.Resources.Resources.Module_MaintenaceMode_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("maintenance-mode", "PDJS.Manage.Maintenance.MaintenanceModule")
		End Sub

		#End Region


	End Class
End Namespace
