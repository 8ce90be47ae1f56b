' Loads each .dll in a set of folders and keeps the loaded assemblies in a shared list, sorted by
' simple name, for later queries. Init must run before either List overload, because both read the
' list that Init fills. GetFolders normalizes the folder names and GetFiles expands them to full
' file paths. Load then loads each file by name, logging and skipping failures instead of aborting
' the scan.
Option Strict On
Option Explicit On
Option Infer On
Imports System.IO
Imports System.Reflection
Imports Sydatra.Core.Extensions
Imports Sydatra.Logging

Namespace Internals

Public NotInheritable Class AssemblyLoader

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of AssemblyLoader)()
    ''' <summary>
    ''' Nothing until Init runs; each Init call replaces it wholesale and discards the earlier
    ''' results.
    ''' </summary>
    Private Shared Assemblies As List(Of Assembly)

    Private Sub New()
    End Sub

    Public Shared Sub Init(ParamArray paths() As String)
        Assemblies = Load(paths)
    End Sub

    ' ------------------------------------------------------ LIST ASSEMBLIES

    Public Shared Function List() As IEnumerable(Of Assembly)
        ' The identity projection hands out a view rather than the list itself, so callers cannot
        ' cast it back to List and change the shared state.
        Return Assemblies.Select(Function(asm) asm)
    End Function

    Public Shared Function List(Of T As Attribute)() As IEnumerable(Of Assembly)
        Return Assemblies.Where(Function(asm) asm.IsDefined(GetType(T), False))
    End Function

    ' ---------------------------------------------------------- LOAD FILES

    Private Shared Function Load(paths As IEnumerable(Of String)) As List(Of Assembly)
        Dim output As New List(Of Assembly)

        For Each filePath As String In GetFiles(paths)
            Try
                ' Reads the identity from the file's metadata; a file that is not a managed
                ' assembly throws here and lands in the catch.
                Dim assemblyName As AssemblyName = AssemblyName.GetAssemblyName(filePath)
                Dim assembly As Assembly = Assembly.Load(assemblyName)
                output.Add(assembly)
                If Log.IsDebugEnabled Then : Log.DebugFormat("{0} v{1}", New Object() {assemblyName.Name, assembly.GetFileVersion()}) : End If
            Catch ex As Exception
                Log.WarnFormat(ex, "Failed to load: {0}", New Object() {filePath})
            End Try
        Next

        Return output.OrderBy(Function(a) a.GetName().Name).ToList()
    End Function

    ' -------------------------------------------------------- GET ASSEMBLIES

    Private Shared Function GetFiles(paths As IEnumerable(Of String)) As List(Of String)
        Dim output As New List(Of String)

        For Each folderPath As String In GetFolders(paths)
            If Directory.Exists(folderPath) Then
                ' Only the folder's top level is searched; folders that do not exist are skipped
                ' without a log entry.
                For Each filePath As String In Directory.EnumerateFiles(folderPath, "*.dll")
                    output.Add(Path.GetFullPath(filePath))
                Next
            End If
        Next

        Return output
    End Function

    Private Shared Function GetFolders(paths As IEnumerable(Of String)) As List(Of String)
        Dim output As New List(Of String)
        For Each folderPath As String In paths
            If Not String.IsNullOrWhiteSpace(folderPath) Then
                If folderPath.Equals(".") Then
                    output.Add(Environment.CurrentDirectory)
                Else
                    output.Add(folderPath)
                End If
            End If
        Next
        ' With no usable entries, for example Init() or Init("", " "), the current directory is
        ' scanned; "." likewise maps to it above.
        If output.Count = 0 Then : output.Add(Environment.CurrentDirectory) : End If
        Return output
    End Function

End Class

End Namespace
