Namespace Tiles
	''' <summary>
	''' Second tile of the "Behaviors" group, between RuleSetsTile and TagExpressionsTile, so
	''' GetTiles and GetActiveTiles return it in that place.
	''' </summary>
	Public Class TagsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "tags.png"
			MyBase.Label = "Tags"
			MyBase.Description = My.Resources.Resources.Module_Tags_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			' Distinct from the "rule-script-tags" route of RuleSetsTile.
			MyBase.ModuleScripts.Add("tags", "PDJS.Manage.Tags.TagsModule")
		End Sub

		#End Region

	End Class
End Namespace
