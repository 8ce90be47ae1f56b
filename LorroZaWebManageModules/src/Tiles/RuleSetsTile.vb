' Rules tile, first in the Behaviors group; alongside icon, label and description it registers
' three client scripts, and a route clash with any other tile would make GetScriptDictionary
' throw.
Namespace Tiles
	Public Class RuleSetsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "arrow_fork2.png"
			MyBase.Label = "Rules"
			MyBase.Description = My.Resources.Resources.Module_Rulesets_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("rules", "PDJS.Manage.Rules.RulesModule")
			MyBase.ModuleScripts.Add("rule-script-editor", "PDJS.Manage.Rules.Editor.EditorModule")
			MyBase.ModuleScripts.Add("rule-script-tags", "PDJS.Manage.Rules.Tags.TagsModule")
		End Sub

		#End Region

	End Class
End Namespace
