' Every hour, removes files whose creation time is more than one day old from the shared folder
' and the Uploads work directory, including all their subfolders. Each run reads the folder list
' from system settings in a fresh data session. Blank or missing folders are skipped, and errors
' are logged instead of thrown.
Imports System.IO
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports Sydatra.Logging
Imports LorroZa.Core.Settings
Imports Sydatra.Core

Namespace Tasks

Friend NotInheritable Class WorkCleanupTask

    ''' <summary>
    ''' Files older than this one day are deleted: a file created 25 hours before the run is
    ''' removed, and one created 23 hours before is kept.
    ''' </summary>
    Private Shared ReadOnly Age As New TimeSpan(1, 0, 0, 0)
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of WorkCleanupTask)()

    Private Sub New()
    End Sub

    Friend Shared Sub Start()
        Dim period As New TimeSpan(1, 0, 0)
        TaskManager.StartTimer(AddressOf DeleteFiles, Nothing, period)
        If Log.IsDebugEnabled Then Log.Debug("Task started!")
    End Sub

    Private Shared Sub DeleteFiles(state As Object)
        ' Save the current time once.
        Dim now As DateTime = Date.Now

        Try
            ' A file that cannot be deleted is skipped and tried again on the next hourly run. Any
            ' other exception stops the rest of this run, including any remaining folders.
            For Each folder As String In GetFolders()
                DeleteFiles(folder, now)
            Next
            If Log.IsDebugEnabled Then Log.Debug("Task complete!")
        Catch ex As Exception
            Log.Error("Failed to clean work directory.", ex)
        End Try
    End Sub

    Private Shared Sub DeleteFiles(folder As String, now As DateTime)
        If String.IsNullOrWhiteSpace(folder) Then Return
        If Not Directory.Exists(folder) Then Return

        If Log.IsDebugEnabled Then Log.DebugFormat("Cleaning {0} ...", folder)

        ' Only files are removed; subdirectories are left in place even when they end up empty.
        For Each filePath As String In Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)
            Dim fi As New FileInfo(filePath)
            ' Both Date.Now and CreationTime are local times, so the comparison stays in local
            ' time.
            If now.Subtract(fi.CreationTime) > Age Then
                If Log.IsDebugEnabled Then Log.DebugFormat("Deleting {0} ...", Path.GetFileName(filePath))
                Try
                    fi.Delete()
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    Log.Warn("Failed to delete " & filePath, ex)
                End Try
            End If
        Next
    End Sub

    Private Shared Function GetFolders() As IEnumerable(Of String)
        Dim folders As New List(Of String)

        Using New DataSession
            folders.Add(SystemSetting.GetSharedFolder())
            folders.Add(SystemSetting.GetWorkDirectory("Uploads"))
        End Using

        Return folders
    End Function

End Class

End Namespace
