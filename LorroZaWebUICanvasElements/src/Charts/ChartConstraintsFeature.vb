' Exposes the chart target's filter condition for editing, copying Target.Condition into
' Constraints on Load and writing it back on Save.
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.Queries
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Services.Queries
Imports Newtonsoft.Json

Namespace Charts

    ''' <summary>
    ''' Chart filters feature
    ''' </summary>
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.FiltersEditor")>
    Public Class ChartConstraintsFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' This has no initializer, so it stays Nothing until Load runs; Load and Save both assume
        ''' a non-null Target.
        ''' </summary>
        Public Property Constraints As ConditionUIO

        Public Overrides Sub Load()
            Me.Constraints = MyBase.Target.Condition
        End Sub

        Public Overrides Sub Save()
            MyBase.Target.Condition = Me.Constraints
        End Sub

    End Class

End Namespace
