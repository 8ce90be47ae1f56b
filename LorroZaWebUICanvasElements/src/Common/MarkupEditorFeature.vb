' Shows a Markup element's text in the editor named by AceTextEditor. Load copies the text in and
' Save copies it out, and AllowHtml lets the posted HTML bind.
Imports LorroZa.Web.UI.FeatureSets
Imports System.Web.Mvc

Namespace Common

  <AceTextEditor("Markup")>
  Public Class MarkupEditorFeature
    Inherits Feature(Of Markup)

    Public Sub New(parent As TargetContext)
      MyBase.New(parent)
    End Sub

    <AllowHtml>
    Public Property Markup As String

    Public Overrides Sub Load()
      Me.Markup = Target.Markup
    End Sub

    Public Overrides Sub Save()
      Target.Markup = Me.Markup
    End Sub

  End Class

End Namespace
