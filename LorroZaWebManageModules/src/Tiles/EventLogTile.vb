' Event Log tile, the last entry of the System group, with icon, label, resource description and
' one registered client script.
Namespace Tiles
	Public Class EventLogTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "history2.png"
			MyBase.Label = "Event Log"
			MyBase.Description = My.Resources.Resources.Module_EventLog_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("eventlog", "PDJS.Manage.EventLog.EventLogModule")
		End Sub

		#End Region 


	End Class
End Namespace
