Imports System.Reflection
Imports System.Web.Compilation
Imports System.Web.Hosting

Namespace Environment

    ''' <summary>
    ''' The application's assemblies (those of the web application's bin folder when hosted,
    ''' else those loaded), and the types that they hold.
    ''' </summary>
    Public Class AssemblyCatalog

        Friend Sub New()
        End Sub

        Public ReadOnly Property All As IEnumerable(Of Assembly)
            Get
                Dim loaded As IEnumerable(Of Assembly)
                If HostingEnvironment.IsHosted Then
                    loaded = BuildManager.GetReferencedAssemblies().Cast(Of Assembly)()
                Else
                    loaded = AppDomain.CurrentDomain.GetAssemblies()
                End If
                Return loaded.Where(Function(a) Not a.IsDynamic).Distinct().ToList()
            End Get
        End Property

        ''' <summary>
        ''' Whether the type is a T; a type whose own dependencies the runtime lacks (Mono has no
        ''' WebSockets in System.Web) is none.
        ''' </summary>
        Private Function IsAssignable(target As Type, type As Type) As Boolean
            Try
                Return target.IsAssignableFrom(type)
            Catch ex As TypeLoadException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Every type that T is assignable from, T itself, interfaces and abstract types
        ''' included.
        ''' </summary>
        Public Function GetTypes(Of T)() As IList(Of Type)
            Dim result As New List(Of Type)
            For Each asm In All
                result.AddRange(GetLoadableTypes(asm).Where(Function(type) IsAssignable(GetType(T), type)))
            Next
            Return result
        End Function

        ''' <summary>
        ''' The type of the given name (full name, or assembly-qualified); Nothing when none is
        ''' found and throwOnError is False.
        ''' </summary>
        Public Shadows Function [GetType](name As String, throwOnError As Boolean) As Type
            Dim found = If(String.IsNullOrEmpty(name), Nothing, Type.GetType(name, False))
            If found Is Nothing AndAlso Not String.IsNullOrEmpty(name) Then
                For Each asm In All
                    found = asm.GetType(name, False)
                    If found IsNot Nothing Then Exit For
                Next
            End If
            If found Is Nothing AndAlso throwOnError Then Throw New TypeLoadException($"Type {name} was not found in the application's assemblies.")
            Return found
        End Function

        Public Function GetAssembliesWithAttribute(Of TAttribute As Attribute)() As IList(Of Assembly)
            Return All.Where(Function(a) a.IsDefined(GetType(TAttribute), False)).ToList()
        End Function

        Private Shared Function GetLoadableTypes(asm As Assembly) As IEnumerable(Of Type)
            Try
                Return asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Return ex.Types.Where(Function(t) t IsNot Nothing)
            End Try
        End Function

    End Class

End Namespace
