' Micro editor that runs the SystemVariableEditor client script; TextProperty is the given
' property name passed through the CamelCase extension.
Imports Sydatra.Client.Extensions
Imports LorroZa.Web.UI.FeatureSets

Namespace SystemVariables
  Public Class SystemVariableEditor
    Inherits MicroEditor


    Public Sub New(textPropertyName As String)
      Me.TextProperty = textPropertyName.CamelCase

      Script = "PDJS.Shared.Features.Editors.SystemVariableEditor"
    End Sub


    Public Property TextProperty As String
  End Class
End Namespace
