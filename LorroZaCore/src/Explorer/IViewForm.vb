' Interfaces for forms that show a View. The optional variant can switch to a built-in view
' identified by a string ID.
Imports LorroZa.Core.Queries

Namespace Explorer

    Public Interface IViewForm

        Property View As View

    End Interface

    Public Interface IViewFormBuiltInOptional
        Inherits IViewForm

        ReadOnly Property BuiltInViewID As String
        Property UseBuiltInView As Boolean

    End Interface

End Namespace
