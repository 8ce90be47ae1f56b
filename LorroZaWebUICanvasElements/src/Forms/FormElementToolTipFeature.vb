' Edits a form element's tooltip and accepts HTML input. Save stores Nothing when removeHTML
' leaves blank text.
Imports System.Web.Mvc
Imports Sydatra.Client.Extensions
Imports LorroZa.Web.UI.FeatureSets

Namespace Forms

    ''' <summary>Adds the ability to add a tooltip to the Canvas Element.</summary>
    Public Class FormElementToolTipFeature
        Inherits Feature(Of FormElement)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' AllowHtml stops MVC request validation from rejecting markup bound to this property.
        ''' </summary>
        <AllowHtml()>
        Public Property Tooltip As String

        Public Overrides Sub Load()
            Tooltip = Target.Tooltip
        End Sub

        Public Overrides Sub Save()
            If String.IsNullOrWhiteSpace(Tooltip.removeHTML()) Then
                Target.Tooltip = Nothing
            Else
                Target.Tooltip = Tooltip
            End If
        End Sub
    End Class
End Namespace
