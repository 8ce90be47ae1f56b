' System Settings tile, first in the System group; it gives icon, label and resource description,
' registers one client script, and overrides no load condition or state update.
Namespace Tiles
	Public Class SystemSettingsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "clipboard_checks.png"
			MyBase.Label = "System Settings"
			MyBase.Description = My.Resources.Resources.Module_SystemSettings_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("system-settings", "PDJS.Manage.Settings.SettingsModule")
		End Sub

		#End Region

		#Region " Constructors "

		#End Region


	End Class
End Namespace
