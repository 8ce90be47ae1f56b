' Edits the chart's legend fields; MeetsLoadConditions turns this feature off for pie charts. Load
' and Save copy the list between the target and LegendFields only when a target exists.
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Web.UI.FeatureSets

Namespace Charts

    ''' <summary>
    ''' Chart legend placement feature
    ''' </summary>
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.LegendEditor")>
    Public Class ChartLegendFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <FeatureSets.Editors.Modifiers.MapErrorCodes(2)>
        Public Property LegendFields As New List(Of LegendFieldDTO)

        Public Overrides Sub Load()

            If Not MyBase.Target Is Nothing Then
                Me.LegendFields = MyBase.Target.LegendFields
            End If

        End Sub

        Public Overrides Sub Save()

            If Not MyBase.Target Is Nothing Then
                MyBase.Target.LegendFields = Me.LegendFields
            End If

        End Sub

        ''' <summary>
        ''' Empties the target's own list in place instead of replacing it, and assumes Target is
        ''' non-null, unlike Load and Save.
        ''' </summary>
        Public Overrides Sub Unload()
            MyBase.Target.LegendFields.Clear()
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Not MyBase.IsPie
        End Function

    End Class

End Namespace
