' Removes old files from the shared work directory on an hourly timer. Start registers DeleteFiles
' with TaskManager on a one-hour period. Each run reads the work directory setting in its own
' session and transaction, then deletes every file, including files in subdirectories, created
' more than 24 hours before the pass began. Directories themselves are left in place.
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports LorroZa.Core.Settings
Imports System.IO

Namespace Services.Storage
    Friend NotInheritable Class CleanupTask
        Private Sub New()
        End Sub

        Friend Shared Sub Start()
            Dim period As New TimeSpan(1, 0, 0)
            TaskManager.StartTimer(AddressOf DeleteFiles, Nothing, period)
        End Sub

        Private Shared Sub DeleteFiles(state As Object)
            Dim dir = GetWorkDirectory()
            ' If the setting is unset or the directory is missing, the pass does nothing and waits
            ' for the next timer tick.
            If String.IsNullOrWhiteSpace(dir) OrElse Not Directory.Exists(dir) Then
                Return
            End If

            ' One timestamp is used for the whole pass; for example, a file created 25 hours
            ' earlier is deleted and one created 23 hours earlier is kept.
            Dim currentTime = DateTime.Now

            For Each filePath In Directory.EnumerateFiles(dir, "*", SearchOption.AllDirectories)
                Dim info As New FileInfo(filePath)
                If currentTime.Subtract(info.CreationTime).TotalHours > 24 Then
                    ' A file that cannot be deleted is skipped; it is tried again on the next run
                    ' while the rest of this pass continues.
                    Try
                        info.Delete()
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    End Try
                End If
            Next
        End Sub

        Protected Shared Function GetWorkDirectory() As String
            Dim workDirectory As String = Nothing

            Using s As New CoreSession(), tx As New CoreTransaction()
                workDirectory = SystemSetting.GetWorkDirectory("Shared")
            End Using

            Return workDirectory
        End Function
    End Class
End Namespace
