' Expressions tile in the Behaviors group, with icon, label, resource description and a single
' registered client script.
Namespace Tiles
	Public Class TagExpressionsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "logic_and.png"
			MyBase.Label = "Expressions"
			MyBase.Description = My.Resources.Resources.Module_Expressions_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("tag-expressions", "PDJS.Manage.Expressions.ExpressionsModule")
		End Sub

		#End Region

	End Class
End Namespace
