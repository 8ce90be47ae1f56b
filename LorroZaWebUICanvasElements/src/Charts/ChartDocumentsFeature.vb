' Edits the document types on the chart target's anchor, but only for charts built on a
' document-based query template. MeetsLoadConditions gates the feature by looking up the target's
' template. Load and Save skip their copy when the target has no anchor, which leaves
' DocumentTypes at its current value.
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.Queries
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services
Imports LorroZa.Services.Queries
Imports Newtonsoft.Json
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Charts

    ''' <summary>
    ''' chart documents feature
    ''' </summary>
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.DocumentsEditor")>
    Public Class ChartDocumentsFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        Public Property DocumentTypes As New DocumentTypesDTO

        Public Overrides Sub Load()
            If Not MyBase.Target.Anchor Is Nothing Then
                Me.DocumentTypes = MyBase.Target.Anchor.DocumentTypes
            End If
        End Sub

        Public Overrides Sub Save()

            If Not MyBase.Target.Anchor Is Nothing Then
                MyBase.Target.Anchor.DocumentTypes = Me.DocumentTypes
            End If

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return (Not MyBase.Target Is Nothing AndAlso Me.IsDocumentBasedTemplate(MyBase.Target.TemplateId))
        End Function

        ''' <summary>
        ''' Searches GetQueryTemplates in order for the first template whose Id matches. An id with
        ''' no match returns False, for example 7 when only 3 and 5 exist.
        ''' </summary>
        Private Function IsDocumentBasedTemplate(ByVal templateId As Integer) As Boolean

            Dim isDocumentBased = False

            For Each template In Me.GetQueryTemplates()

                If template.Id = templateId Then
                    isDocumentBased = template.IsDocumentBased
                    Exit For
                End If

            Next

            Return isDocumentBased

        End Function

    End Class

End Namespace
