' Content editor for a Text element. Load copies the element's at value into Text and also reads
' BackgroundColor, but Save writes back only Text. AllowHtml lets MVC model binding accept markup
' in Text.
Imports Sydatra.Client.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports System.Web.Mvc

Namespace Common
    Public Class TextEditorFeature
        Inherits Feature(Of Text)

        <AllowHtml()> Public Property Text As String
        Public Property BackgroundColor As String

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        Public Overrides Sub Load()
            Text = Target.at
            BackgroundColor = Target.BackgroundColor
        End Sub

        Public Overrides Sub Save()
            Target.at = Text
        End Sub
    End Class
End Namespace
