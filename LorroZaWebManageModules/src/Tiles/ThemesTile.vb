' Themes tile in the System group, setting icon, label and resource description and registering
' one client script.
Namespace Tiles
	Public Class ThemesTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "photographic_filters.png"
			MyBase.Label = "Themes"
			MyBase.Description = My.Resources.Resources.Module_Themes_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("themes", "PDJS.Manage.Themes.ThemesModule")
		End Sub

		#End Region

	End Class
End Namespace
