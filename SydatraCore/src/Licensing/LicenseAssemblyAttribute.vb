Imports System.Reflection
Imports Sydatra.Core.Internals

Namespace Licensing

    ''' <summary>
    ''' Marks an assembly that holds licensed products and compliance validators.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class LicenseAssemblyAttribute
        Inherits Attribute

        ''' <summary>
        ''' The assemblies of the program that carry this attribute (AssemblyLoader.Init runs first).
        ''' </summary>
        Public Shared Function GetAssemblies() As IEnumerable(Of Assembly)
            Return AssemblyLoader.List(Of LicenseAssemblyAttribute)()
        End Function

    End Class

End Namespace
