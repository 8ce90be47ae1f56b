' Copies an Image's Tooltip into an editable property on Load and back on Save. AllowHtml lets MVC
' model binding accept markup in the posted tooltip.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Web.Mvc

Namespace Common

  <ResourceAssignment(GetType(CanvasRx), "Button")>
  Public Class ImageTooltipFeature
    Inherits Feature(Of Image)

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
