' Two sealed List(Of String) subclasses, distinct types that nothing can inherit further.
Namespace Forms

    Public NotInheritable Class ScriptAlerts
        Inherits List(Of String)
    End Class

    Public NotInheritable Class ScriptErrors
        Inherits List(Of String)
    End Class

End Namespace
