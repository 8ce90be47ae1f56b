' Insights tile in the Views and Reports group; it sets icon, label and resource description and
' registers two client scripts, each needing a route no other tile registers.
Namespace Tiles
	Public Class InsightsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize()
			MyBase.Icon = "eye.png"
			MyBase.Label = "Insights"
			MyBase.Description = My.Resources.Resources.Module_Insights_Description
		End Sub

		Protected Overrides Sub RegisterScripts()
			MyBase.ModuleScripts.Add("insights", "PDJS.Manage.Views.Insights.InsightsModule")
			MyBase.ModuleScripts.Add("insights-viewer", "PDJS.Manage.Views.Insights.ViewerModule")
		End Sub

		#End Region

	End Class
End Namespace
