' Wraps a Compiler as the public entry point. Construction scans this library's own assembly for
' concrete ActionFactory and TermFactory types, instantiates each one and registers it with the
' compiler under its keyword and every alias. Compile, GetActions and GetTerms then delegate to
' that compiler. Subclasses can call the protected Register to add factories from further
' assemblies.
Imports System.Reflection

Imports Sydatra.Logging
Imports Sydatra.Rules.Internals

Public Class RuleEngine

  Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of RuleEngine)()

  Private ReadOnly Compiler As Compiler

  Public Sub New(ByVal options As CompilerOptions)

    Compiler = New Compiler(options)
    Register(GetType(RuleEngine).Assembly)

  End Sub

  Public Function Compile(ByVal source As RuleSource, Optional ByVal ctx As CompilerContext = Nothing) As RuleSet

    Return Compiler.Compile(source, ctx)

  End Function

  Public Function GetActions() As Dictionary(Of String, ActionFactory)

    Return Compiler.GetActions()

  End Function

  Public Function GetTerms() As Dictionary(Of String, TermFactory)

    Return Compiler.GetTerms()

  End Function

  Protected Sub Register(ByVal asm As Assembly)

    If Log.IsDebugEnabled Then Log.DebugFormat("Scanning {0} ...", asm.GetName().Name)

    RegisterActions(asm)
    RegisterTerms(asm)

  End Sub

  Private Sub RegisterActions(ByVal asm As Assembly)

    ' Skips factories that report IsLocal. For each of the others, the keyword and every alias are
    ' registered to the same factory instance.
    For Each type In EnumerateTypes(Of ActionFactory)(asm)
      Dim obj = CreateObject(type)
      If obj IsNot Nothing Then
        Dim factory = CType(obj, ActionFactory)
        If Not factory.IsLocal Then
          If Log.IsDebugEnabled Then
            Log.Debug(factory.DeclaringType.FullName)
          End If
          Compiler.Register(factory.Keyword, factory)
          ' Aliases may be Nothing, in which case ?.Length yields Nothing, which the If treats as
          ' False.
          If factory.Aliases?.Length > 0 Then
            For Each alias1 In factory.Aliases
              Compiler.Register(alias1, factory)
            Next
          End If
        End If
      End If
    Next

  End Sub

  Private Sub RegisterTerms(ByVal asm As Assembly)

    For Each type In EnumerateTypes(Of TermFactory)(asm)
      Dim obj = CreateObject(type)
      If obj IsNot Nothing Then
        Dim factory = CType(obj, TermFactory)
        If Not factory.IsLocal Then
          If Log.IsDebugEnabled Then
            Log.Debug(factory.DeclaringType.FullName)
          End If
          Compiler.Register(factory.Keyword, factory)
          If factory.Aliases?.Length > 0 Then
            For Each alias1 In factory.Aliases
              Compiler.Register(alias1, factory)
            Next
          End If
        End If
      End If
    Next

  End Sub


  ''' <summary>
  ''' Passing True lets Activator use non-public parameterless constructors. A type that cannot be
  ''' built is logged as a warning and returned as Nothing, which the callers skip, so one failing
  ''' factory does not stop the scan.
  ''' </summary>
  Private Shared Function CreateObject(ByVal type As Type) As Object

    Try
      Return Activator.CreateInstance(type, True)
    Catch ex As Exception
      Log.WarnFormat(ex, "Failed to create {0}.", type.FullName)
      Return Nothing
    End Try

  End Function

  Private Shared Function EnumerateTypes(Of T)(ByVal asm As Assembly) As IEnumerable(Of Type)

    ' IsAbstract excludes both interfaces and abstract classes. Sorting by full name makes the
    ' registration order, and the debug log, the same on every run.
    Return asm.GetTypes() _
      .Where(Function(type) Not type.IsAbstract AndAlso GetType(T).IsAssignableFrom(type)) _
      .OrderBy(Function(type) type.FullName)

  End Function

End Class
