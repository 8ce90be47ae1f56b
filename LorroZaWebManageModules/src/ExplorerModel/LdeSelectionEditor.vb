' Configures a micro editor that names its client script and the properties it uses for text. The
' constructor camel-cases both names, and DefaultTextProperty stays Nothing when no default is
' given.
Imports Sydatra.Client.Extensions
Imports LorroZa.Web.UI.FeatureSets

Namespace ExplorerModel
    Public Class LdeSelectionEditor
        Inherits MicroEditor

        Public Sub New(textProperty As String, Optional defaultTextProperty As String = Nothing)
            If defaultTextProperty IsNot Nothing Then
                Me.DefaultTextProperty = defaultTextProperty.CamelCase()
            End If

            Me.TextProperty = textProperty.CamelCase()
            Script = "LorroZa.Web.Manage.Modules.ExplorerModel.LdeSelectionEditor"
        End Sub

        Public Property DefaultTextProperty As String
        Public Property TextProperty As String
    End Class
End Namespace
