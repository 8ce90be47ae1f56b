' Overview tile with only a label and one client script; EnsureList places it in no group.
Namespace Tiles
	Public Class OverviewTile
		Inherits ModuleTile
		
		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Label = "Overview"
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("overview", "PDJS.Manage.Overview.OverviewModule")
		End Sub

		#End Region

	End Class
End Namespace
