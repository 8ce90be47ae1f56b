' System Variables tile in the Behaviors group; Initialize sets icon, label and resource
' description, and RegisterScripts adds one client script.
Namespace Tiles
	Public Class SystemVariablesTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "formula.png"
			MyBase.Label = "System Variables"
			MyBase.Description = My.Resources.Resources.Module_SystemVariables_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("system-variables", "PDJS.Manage.SystemVariables.SystemVariablesModule")
		End Sub

		#End Region

	End Class
End Namespace
