' Edits the chart's category fields and enforces the pie-chart rule of exactly one category. Load
' and Save copy the list between the target and CategoryFields only when a target exists, and both
' Save and Validate run the same count check.
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Web.UI.FeatureSets

Namespace Charts

    ''' <summary>
    ''' Chart categories feature
    ''' </summary>
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.CategoriesEditor")>
    Public Class ChartCategoriesFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <FeatureSets.Editors.Modifiers.MapErrorCodes(3)>
        Public Property CategoryFields As New List(Of LorroZa.Services.Canvas.Charts.CategoryFieldDTO)

        Public Overrides Sub Load()

            If Not MyBase.Target Is Nothing Then
                Me.CategoryFields = MyBase.Target.CategoryFields
            End If

        End Sub

        ''' <summary>
        ''' The check only adds warnings, so the fields are still written back even when a pie chart
        ''' has zero or several categories.
        ''' </summary>
        Public Overrides Sub Save()

            Call CategoryCountCheck()

            If Not MyBase.Target Is Nothing Then
                MyBase.Target.CategoryFields = Me.CategoryFields
            End If

        End Sub

        Public Overrides Sub Validate()
            Call MyBase.Validate()
            Call CategoryCountCheck()
        End Sub

        ''' <summary>
        ''' For a pie chart, 0 fields triggers the first warning and 2 fields the second; exactly 1
        ''' field, or any non-pie chart, adds nothing.
        ''' </summary>
        Private Sub CategoryCountCheck()

            If MyBase.IsPie And Me.CategoryFields.Count = 0 Then
                MyBase.Errors.AddWarning("Pie charts must contain a category field.", Nothing)
            End If

            If MyBase.IsPie And Me.CategoryFields.Count > 1 Then
                MyBase.Errors.AddWarning("Pie charts must contain only one category field.", Nothing)
            End If

        End Sub

    End Class

End Namespace
