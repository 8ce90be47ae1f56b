' Links a ProcessView target to the CanvasRx resource "ProcessDecisions" through the Feature base
' class. Its Load and Save overrides are empty, so no values are copied to or from the target.
Imports Newtonsoft.Json
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Process

    <ResourceAssignment(GetType(CanvasRx), "ProcessDecisions")>
    Public Class ProcessDecisionsFeature
        Inherits Feature(Of ProcessView)

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Overrides Sub Load()

        End Sub

        Public Overrides Sub Save()

        End Sub

    End Class

End Namespace
