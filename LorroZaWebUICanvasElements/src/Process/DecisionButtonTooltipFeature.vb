' Edits only a DecisionButton's Tooltip; AllowHtml lets MVC request validation accept HTML markup
' in it, and Load and Save copy it unchanged.
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Canvas
Imports LorroZa.Services.PortfolioRecord
Imports LorroZa.Web.UI.FeatureSets

Namespace Process

	Public Class DecisionButtonTooltipFeature
		Inherits Feature(Of DecisionButton)

		Public Sub New(parent As TargetContext)
			MyBase.New(parent)
		End Sub

		<AllowHtml>
		Public Property Tooltip As String

		Public Overrides Sub Load()
			Tooltip = Target.Tooltip
		End Sub

		Public Overrides Sub Save()
			Target.Tooltip = Tooltip
		End Sub
	End Class
End Namespace
