' Exports the configuration as a background task and leaves a gzip-compressed XML file in the
' Shared folder of the application work directory. Run starts Exec through RunTask and returns the
' task ID. Exec opens a session and transaction, lets the exporter report progress through LogInfo
' and query the database through ExecuteScalar, and then writes the file. Once the task completes
' without failing, status reports carry the file path under the path tag.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Linq
Imports Sydatra.Core
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports Core = LorroZa.Core
Imports Services = LorroZa.Services
Imports Security = LorroZa.Core.Security

Namespace Services.Configuration
    ''' <summary>
    ''' Exports the configuration into the file system.
    ''' </summary>
    Friend NotInheritable Class ExportTask
        Inherits ServiceTask

        Private ConfigFile As String

        Private Sub New()
        End Sub

        Public Shared Function Run() As Guid
            Dim task As New ExportTask()

            task.RunTask(AddressOf task.Exec, Nothing)
            Return task.Id
        End Function

        Protected Overrides Sub OnTaskStatus(ByVal status As TaskStatusDTO)
            If status.Complete AndAlso Not Failed AndAlso Not String.IsNullOrWhiteSpace(ConfigFile) Then status.Tags("path") = ConfigFile
        End Sub

        Private Sub Exec(ByVal state As Object)
            Using New CoreSession()
                Using New CoreTransaction()
                    Exec()
                End Using
            End Using
        End Sub

        Private Sub Exec()
            ' Sixteen steps are reserved up front. Each LogInfo message advances one step, and
            ' writing the file takes one more.
            AddSteps(16)

            Dim exporter As New Core.Configuration.Exporter(AddressOf LogInfo, AddressOf ExecuteScalar)
            Dim doc As XDocument = exporter.Export()

            ConfigFile = ExportFile(doc)
            NextStep(1)
        End Sub

        Private Function ExportFile(ByVal doc As XDocument) As String
            Dim base As String = Path.Combine(GetWorkDirectory(), "Shared")
            Dim filePath As String
            Dim src As MemoryStream
            Dim xml As String

            Directory.CreateDirectory(base)
            filePath = Path.Combine(base, "config.pdc")
            ' The XML is written unformatted and UTF-8 encoded. File.Create replaces any earlier
            ' config.pdc, so each export overwrites the previous one.
            xml = doc.ToString(SaveOptions.DisableFormatting)
            src = New MemoryStream(Encoding.UTF8.GetBytes(xml), False)

            Using dest As FileStream = File.Create(filePath)
                Using str As GZipStream = New GZipStream(dest, CompressionMode.Compress)
                    src.CopyTo(str)
                End Using
            End Using
            Return filePath
        End Function

        Private Function GetWorkDirectory() As String
            Dim dir As String = Nothing

            ' The setting is read in its own transaction. A blank value stops the export with
            ' InvalidOperationException before any directory or file is created.
            Using New CoreTransaction()
                dir = Core.AppSetting.GetStringValue("sys.application.work.directory")
            End Using
            If String.IsNullOrWhiteSpace(dir) Then Throw New InvalidOperationException("Application Work Directory is not set.")
            Return dir
        End Function

        Private Function ExecuteScalar(ByVal sql As String) As Object
            Using cmd As IDbCommand = CurrentSession.CreateCommand(sql, True)
                Dim obj As Object = cmd.ExecuteScalar()

                ' DBNull is mapped to Nothing, so callers test for a single empty value.
                If obj Is Nothing OrElse obj Is DBNull.Value Then Return Nothing
                Return obj
            End Using
        End Function

        Private Sub LogInfo(ByVal msg As String)
            AddInfo(msg)
            SetAction(msg)
            NextStep(1)
        End Sub
    End Class
End Namespace
