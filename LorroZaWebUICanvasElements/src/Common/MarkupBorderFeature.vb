' Edits a Markup element's border. Load copies color, style and width from Target, and Save writes
' them back. Width is a string with HTML units, color uses a color editor with a theme default id,
' and style uses the border-style editor.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.Canvas.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Common

  <ResourceAssignment(GetType(CanvasRx), "MarkupBorder")>
  Public Class MarkupBorderFeature
    Inherits Feature(Of Markup)

    Public Sub New(parent As TargetContext)
      MyBase.New(parent)
    End Sub

    <StringEditor>
    <Modifiers.HtmlUnits>
    Public Property BorderWidth As String

    <ColorEditor(DefaultId:="veldemex-theme-base-1-border-color")>
    Public Property BorderColor As String

    <HtmlBorderEditor>
    Public Property BorderStyle As String


    Public Overrides Sub Load()
      BorderColor = Target.BorderColor
      BorderStyle = Target.BorderStyle
      BorderWidth = Target.BorderWidth
    End Sub

    Public Overrides Sub Save()
      Target.BorderColor = BorderColor
      Target.BorderStyle = BorderStyle
      Target.BorderWidth = BorderWidth
    End Sub

  End Class

End Namespace
