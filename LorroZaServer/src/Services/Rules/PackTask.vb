' Packs every rule script into a zip file in the shared folder and, once the task completes,
' reports the file's display name and path. RunTaskInternal opens a data session and calls
' PackScripts. PackScripts sets PackageName and PackagePath, creates the archive and adds one
' entry per script through PackScript. OnTaskStatus later reads those two fields and attaches them
' to the status.
Imports System.IO
Imports System.IO.Compression
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Settings

Namespace Services.Rules
Friend NotInheritable Class PackTask
    Inherits ServiceTask
    ''' <summary>
    ''' Both fields are set by PackScripts and remain Nothing if the task stops before that point.
    ''' </summary>
    Private PackageName As String
    Private PackagePath As String

    Private Sub New()
    End Sub

    Friend Shared Function Run() As TaskDTO
        Dim task As New PackTask()
        task.RunTask(AddressOf task.RunTaskInternal, Nothing)
        Return New TaskDTO(task.Id)
    End Function

    Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
        ' The name and path tags are added only to a completed status of a task not marked failed.
        If Not status.Complete OrElse Failed Then Return

        If Not String.IsNullOrWhiteSpace(PackageName) Then status.Tags("name") = PackageName
        If Not String.IsNullOrWhiteSpace(PackagePath) Then status.Tags("path") = PackagePath
    End Sub

#Region " Events "
    Private Sub RunTaskInternal(taskState As Object)
        SetInfo("Packing rule scripts ...")
        ' This is one step for the whole packing, and PackScripts adds one more step per script.
        AddSteps(1)
        Using New DataSession()
            PackScripts()
        End Using
        NextStep()
    End Sub

    Private Sub PackScripts()
        PackageName = Application.FormatFileName("Rules", ".zip")
        PackagePath = GetPackagePath()

        Dim lst = RuleScript.List()
        AddSteps(lst.Count)

        ' The file on disk is named after the task Id, while PackageName is the separate display
        ' name from Application.FormatFileName.
        Using fs = File.Create(PackagePath)
            Using zip As New ZipArchive(fs, ZipArchiveMode.Create)
                For Each item In lst
                    PackScript(zip, item)
                    NextStep()
                Next
            End Using
        End Using
    End Sub

    Private Sub PackScript(zip As ZipArchive, src As RuleScript)
        ' Built-in scripts without content get no entry, but other scripts without content still
        ' get an empty entry.
        If src.IsBuiltIn AndAlso Not src.HasContent Then Return

        SetAction("Packing {0}", src.Name)
        Dim entryName = src.Name & ".rules"
        ' The category becomes a folder in the archive: category "Finance" and name "Audit" give
        ' "Finance\Audit.rules" where the directory separator is a backslash.
        If Not String.IsNullOrWhiteSpace(src.Category) Then entryName = Path.Combine(src.Category, entryName)
        Dim entry = zip.CreateEntry(entryName)

        If src.HasContent Then
            Dim data = src.GetContent()
            Using w = entry.Open()
                w.Write(data, 0, data.Length)
            End Using
        End If
    End Sub

    Private Function GetPackagePath() As String
        Dim d = GetSharedFolder()
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(d)
        Return Path.Combine(d, String.Concat(Id.ToString(), ".zip"))
    End Function

    Private Function GetSharedFolder() As String
        Dim d As String
        Using New CoreTransaction()
            d = SystemSetting.GetSharedFolder()
        End Using
        ' A blank setting is reported through FailTask.
        If String.IsNullOrWhiteSpace(d) Then FailTask("Application work directory is not set.")
        Return d
    End Function
#End Region
End Class

End Namespace
