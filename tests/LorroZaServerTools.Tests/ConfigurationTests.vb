Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Threading
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Tags
Imports LorroZa.Core.Variables
Imports LorroZa.Server.Configuration
Imports LorroZa.Services.Variables

''' <summary>
''' The configuration's export and import (006) on a database of their own, installed through the install tool's
''' DBX on the SQL Server stand-in (stubs/SqlServer/db.sh start): the package written by ExportTask from the
''' database's export functions, read back by ImportTask's handlers.
''' </summary>
Public Class ConfigurationTests

    Private Const DbName As String = "LorroZaConfigurationTests"
    Private Shared ReadOnly Lock As New Object
    Private Shared Installed As Boolean

    Public Sub New()
        SyncLock Lock
            If Installed Then Return
            Dim port = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")
            Dim connection = String.Format("Data Source=127.0.0.1,{0};Initial Catalog={{0}};User ID=sa;Password=sa;Encrypt=False", port)
            SqlConnection.ClearAllPools()
            Using cn As New SqlConnection(String.Format(connection, "master"))
                cn.Open()
                Dim exists As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE [name] = @name", cn)
                exists.Parameters.AddWithValue("@name", DbName)
                If CInt(exists.ExecuteScalar()) > 0 Then Call New SqlCommand("DROP DATABASE [" & DbName & "]", cn).ExecuteNonQuery()
            End Using
            Dim tool = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LorroZaToolsPDDBX.exe")
            Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" /install /q /sv:127.0.0.1,{1} /un:sa /pw:sa /db:{2}", tool, port, DbName)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            start.EnvironmentVariables("MONO_IOMAP") = "all"
            Using p = Process.Start(start)
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("The install failed: " & output)
            End Using
            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory(String.Format(connection, DbName))
            Installed = True
        End SyncLock
    End Sub

    Private Shared Function Finish(task As TaskDTO) As (Failed As Boolean, Messages As String(), Path As String)
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(task.TaskID), 60000))
        Dim status = ServiceTask.GetTask(task.TaskID).GetTaskStatus()
        Return (status.Failed, status.Messages.Select(Function(m) m.Message).ToArray(), If(status.Tags.ContainsKey("path"), status.Tags("path"), Nothing))
    End Function

    ''' <summary>Writes a package of the database as it stands and returns its path.</summary>
    Private Shared Function Export() As String
        Dim result = Finish(ExportTask.Run(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))))
        Assert.False(result.Failed, String.Join(vbLf, result.Messages))
        Return result.Path
    End Function

    <Fact>
    Public Sub ATagAndAVariableExportedAreImportedBackIntoTheClearedDatabase()
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                CurrentSession.CreateSQLQuery("DELETE FROM [dbo].[Tag]").ExecuteUpdate()
                Call New Tag("urgent", "Needs an answer today").Persist()
                Call New SystemVariable("region", VariableType.String, "EU") With {.Description = "Sales region"}.Persist()
            End Using
            Dim file = Export()

            Using New DataSession
                CurrentSession.CreateSQLQuery("DELETE FROM [dbo].[Tag]").ExecuteUpdate()
                CurrentSession.CreateSQLQuery("DELETE FROM [dbo].[System_Variable]").ExecuteUpdate()
            End Using
            Dim result = Finish(ImportTask.Run(file))
            Assert.False(result.Failed, String.Join(vbLf, result.Messages))

            Using New DataSession
                Assert.Equal("Needs an answer today", Tag.Load("urgent").Description)
                Dim variable = SystemVariable.Load("region")
                Assert.Equal(("EU", VariableType.String, "Sales region"), (variable.Value, variable.Type, variable.Description))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub APackageIsRefusedWhereItsTagsAlreadyStand()
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                If Tag.Load("pending") Is Nothing Then Call New Tag("pending").Persist()
            End Using
            Dim result = Finish(ImportTask.Run(Export()))

            Assert.True(result.Failed)
            Assert.Contains("Found Tags.", result.Messages)
            Assert.Contains("Configuration cannot be imported.", result.Messages)
        End Using
    End Sub

End Class
