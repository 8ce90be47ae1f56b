' View Publisher tile, first in the Views and Reports group; like RuleSetsTile it registers three
' client scripts, each needing a route that no other tile registers.
Namespace Tiles
	Public Class ViewPublisherTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "spreadsheet_tool.png"
			MyBase.Label = "View Publisher"
			MyBase.Description = My.Resources.Resources.Module_ViewPublisher_Description
		End Sub

		Protected Overrides Sub RegisterScripts()
			MyBase.ModuleScripts.Add("view-publisher", "PDJS.Manage.Views.PublisherModule")
			MyBase.ModuleScripts.Add("builtin", "PDJS.Manage.Views.BuiltIn.BuiltInModule")
			MyBase.ModuleScripts.Add("builtin-viewer", "PDJS.Manage.Views.BuiltIn.ViewerModule")
		End Sub

		#End Region

	End Class
End Namespace
