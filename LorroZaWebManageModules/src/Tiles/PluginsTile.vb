' Plugins tile in the System group: label, icon and resource description plus one registered
' client script, overriding neither MeetsLoadConditions nor UpdateState.
Namespace Tiles
	Public Class PluginsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Label = "Plugins"
			MyBase.Icon = "plug.png"
			MyBase.Description = My.Resources.Resources.Module_Plugins_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("plugins", "PDJS.Manage.Plugins.PluginsModule")
		End Sub

		#End Region

	End Class
End Namespace
