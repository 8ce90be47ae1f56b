' Processes tile in the Object Model group; it sets icon, label and description and registers two
' client scripts, each of which must use a route unique across all tiles.
Namespace Tiles
	Public Class ProcessesTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "gearwheels.png"
			MyBase.Label = "Processes"
			MyBase.Description = My.Resources.Resources.Module_Processes_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("processes", "PDJS.Manage.Process.ProcessesModule")
			MyBase.ModuleScripts.Add("process", "PDJS.Manage.Process.ProcessModule")
		End Sub

		#End Region

	End Class
End Namespace
