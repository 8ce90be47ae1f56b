' Exposes the entity types on the chart target's anchor for editing: Load copies
' Target.Anchor.EntityTypes into EntityTypes, and Save writes that value back.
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
    ''' Chart anchor editing tools
    ''' </summary>
    <MacroEditor(Script:="PDJS.Canvas.Design.Charts.AnchorsEditor")>
    Public Class ChartAnchorsFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Target and its Anchor must both be non-null here; neither is checked, unlike in the
        ''' documents feature.
        ''' </summary>
        Public Overrides Sub Load()
            Me.EntityTypes = MyBase.Target.Anchor.EntityTypes
        End Sub

        Public Overrides Sub Save()
            MyBase.Target.Anchor.EntityTypes = Me.EntityTypes
        End Sub

        Public Property EntityTypes As New EntityTypesDTO

    End Class

End Namespace
