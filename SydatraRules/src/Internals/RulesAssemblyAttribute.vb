Imports System.Reflection

Namespace Internals

    ''' <summary>
    ''' Identifies an assembly type as being one or more <see cref="Rules.Action" />
    ''' definitions.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class RulesAssemblyAttribute
        Inherits Attribute

    End Class
End Namespace
