Imports System.Reflection
Imports Sydatra.Core.Internals

Namespace Canvas

    ''' <summary>
    ''' Marks an assembly that holds canvas elements, so that their types are known to the
    ''' document's serializer.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class CanvasElementAssemblyAttribute
        Inherits Attribute

        ''' <summary>
        ''' The assemblies of the program that carry this attribute (AssemblyLoader.Init runs first).
        ''' </summary>
        Public Shared Function GetAssemblies() As IEnumerable(Of Assembly)
            Return AssemblyLoader.List(Of CanvasElementAssemblyAttribute)()
        End Function

    End Class

End Namespace
