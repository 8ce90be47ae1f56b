Namespace Actions

    ' The actions that the Manage area edits, one feature set each (FeatureSetsRegistrar). Each is
    ' a plug-in action whose parameters its feature reads and writes by index.

    Public Class CreateEntityAction
        Inherits Plugins.Actions.Action
    End Class

    Public Class DownloadReportAction
        Inherits Plugins.Actions.Action
    End Class

    Public Class ExecuteRuleAction
        Inherits Plugins.Actions.Action
    End Class

    Public Class OpenEmailMessageAction
        Inherits Plugins.Actions.Action
    End Class

    Public Class OpenEntityAction
        Inherits Plugins.Actions.Action
    End Class

    ''' <summary>
    ''' Opens a global view; its parameters are the view id and the new-window flag
    ''' (OpenGlobalViewFeature).
    ''' </summary>
    Public Class OpenGlobalViewAction
        Inherits Plugins.Actions.Action
    End Class

End Namespace
