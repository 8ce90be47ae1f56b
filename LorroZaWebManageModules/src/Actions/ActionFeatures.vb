Imports LorroZa.Web.Plugins.Actions
Imports LorroZa.Web.UI.FeatureSets

Namespace Actions

    ' The features of the actions' feature sets (FeatureSetsRegistrar), each over its own action.

    Public Class CreateEntityFeature
        Inherits ActionFeature(Of CreateEntityAction)

        ''' <summary>
        ''' The target context goes to ActionFeature, which ties this feature to CreateEntityAction.
        ''' </summary>
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class DownloadReportFeature
        Inherits ActionFeature(Of DownloadReportAction)

        ''' <summary>
        ''' Same as the others, bound to DownloadReportAction; the class adds no members of its own.
        ''' </summary>
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class ExecuteRuleFeature
        Inherits ActionFeature(Of ExecuteRuleAction)

        ''' <summary>
        ''' The base ActionFeature is bound to ExecuteRuleAction through the type argument.
        ''' </summary>
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class OpenEmailMessageFeature
        Inherits ActionFeature(Of OpenEmailMessageAction)

        ''' <summary>
        ''' The target context is passed through unchanged; the action type is
        ''' OpenEmailMessageAction.
        ''' </summary>
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
    End Class

    Public Class OpenEntityFeature
        Inherits ActionFeature(Of OpenEntityAction)

        ''' <summary>
        ''' The base ActionFeature is bound to OpenEntityAction; only the constructor is declared
        ''' here.
        ''' </summary>
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
    End Class

End Namespace
