' Assembly-level attribute carrying an integer Order, set as a named argument and left at zero
' when omitted.
Imports System.Reflection
Imports Sydatra.Core.Extensions.AssemblyExtensions

Namespace Plugins

    ''' <summary>
    ''' Declaration for discovering plugin assemblies.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class PluginAssemblyAttribute
        Inherits Attribute

        Public Property [Order] As Integer

    End Class

End Namespace
