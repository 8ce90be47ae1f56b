' Two micro-editors whose only job is to bind a client script name. ProcessDecisionFeature uses
' one for MoveToId, the target stage, and the other for StatusId, the new status.
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Services
Imports LorroZa.Services.Processes
Imports LorroZa.Web.Manage.Modules.Personalization
Imports LorroZa.Web.UI.FeatureSets

Namespace Process

    Public Class DecisionStageEditor
        Inherits MicroEditor

        Public Sub New()

            Script = "PDJS.Manage.Process.DecisionStageEditor"
            
        End Sub

    End Class

    Public Class DecisionStatusEditor
        Inherits MicroEditor

        Public Sub New()

            Script = "PDJS.Manage.Process.DecisionStatusEditor"
            
        End Sub

    End Class

End Namespace
