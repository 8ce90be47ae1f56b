Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Extensions

    ''' <summary>
    ''' What the program reads from its assemblies: their versions, product names and the classes
    ''' they hold.
    ''' </summary>
    Public Module AssemblyExtensions

        ''' <summary>
        ''' Gets the classes of the assembly that can be created as T (no abstract classes or interfaces)
        ''' </summary>
        <Extension>
        Public Function GetTypes(Of T)(asm As Assembly) As IEnumerable(Of Type)
            Return asm.GetTypes().Where(Function(x) x.IsClass AndAlso Not x.IsAbstract AndAlso GetType(T).IsAssignableFrom(x))
        End Function

        ''' <summary>
        ''' Gets the classes of all the assemblies that can be created as T
        ''' </summary>
        <Extension>
        Public Function GetTypes(Of T)(asms As IEnumerable(Of Assembly)) As IEnumerable(Of Type)
            Return asms.SelectMany(Function(asm) asm.GetTypes(Of T)())
        End Function

        ''' <summary>
        ''' Gets the file version of the assembly, or its assembly version when it has none
        ''' </summary>
        <Extension>
        Public Function GetFileVersion(asm As Assembly) As Version
            Dim attr = asm.GetCustomAttribute(Of AssemblyFileVersionAttribute)()
            Return If(attr Is Nothing, asm.GetName().Version, New Version(attr.Version))
        End Function

        ''' <summary>
        ''' Gets the product name of the assembly
        ''' </summary>
        <Extension>
        Public Function GetProductName(asm As Assembly) As String
            Return asm.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product
        End Function

    End Module

End Namespace
