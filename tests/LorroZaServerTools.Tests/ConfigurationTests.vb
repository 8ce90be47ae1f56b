Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Threading
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Settings
Imports LorroZa.Core.Tags
Imports LorroZa.Core.Variables
Imports LorroZa.Server.Configuration
Imports LorroZa.Services.Variables

''' <summary>
''' The configuration's export and import (LorroZaServerConfiguration) on a database of their own, installed through the install tool's
''' DBX on the SQL Server stand-in (stubs/SqlServer/db.sh start): the package written by ExportTask from the
''' database's export functions, read back by ImportTask's handlers into the database installed anew.
''' </summary>
Public Class ConfigurationTests

    ''' <summary>
    ''' This database is also used by PdfexExportTests, which builds this class just to have it
    ''' installed.
    ''' </summary>
    Private Const DbName As String = "LorroZaConfigurationTests"
    Private Shared ReadOnly Lock As New Object
    Private Shared Installed As Boolean

    ''' <summary>
    ''' The install runs once per process under the shared lock. If it throws, Installed stays
    ''' False, so the next test's constructor tries again rather than failing for good.
    ''' </summary>
    Public Sub New()
        SyncLock Lock
            If Installed Then Return
            TestDatabase.Install(DbName)
            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            ' The data layer is pointed at this database only. The second test adds its tag in a
            ' session opened on this factory.
            SessionManager.InitFactory(TestDatabase.ConnectionString(DbName))
            Installed = True
        End SyncLock
    End Sub

    ''' <summary>The keys of the installed database, as the server's start loads them.</summary>
    Private Shared Sub LoadKeys()
        Using New DataSession
            SystemSetting.Init()
        End Using
    End Sub

    ''' <summary>
    ''' Waits up to 60000 ms for the task, then returns its failed flag, its messages, and its
    ''' "path" tag, or Nothing when the task set no path.
    ''' </summary>
    Private Shared Function Finish(task As TaskDTO) As (Failed As Boolean, Messages As String(), Path As String)
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(task.TaskID), 60000))
        Dim status = ServiceTask.GetTask(task.TaskID).GetTaskStatus()
        Return (status.Failed, status.Messages.Select(Function(m) m.Message).ToArray(), If(status.Tags.ContainsKey("path"), status.Tags("path"), Nothing))
    End Function

    ''' <summary>Writes a package of the database as it stands and returns its path.</summary>
    Private Shared Function Export() As String
        ' Starts the export into a fresh temporary location named by a GUID. It returns the path
        ' the task reports in its "path" tag, not the one passed in.
        Dim result = Finish(ExportTask.Run(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))))
        Assert.False(result.Failed, String.Join(vbLf, result.Messages))
        Return result.Path
    End Function

    <Fact>
    Public Sub ATagAVariableAndAnEntityTypeWithItsFolderAndFormComeBackIntoANewDatabase()
        Using CurrentUser.AsUser("admin")
            LoadKeys()
            Using New DataSession
                ' In VB, Call is needed to run a method on a New expression as a statement.
                Call New Tag("urgent", "Needs an answer today").Persist()
                Call New SystemVariable("region", VariableType.String, "EU") With {.Description = "Sales region"}.Persist()
                Dim contracts As New ExplorerFolder("Contracts", Nothing) With {.Form = TabbedForm.Create()}
                ' The folder with its tabbed form is attached to the new entity type's root
                ' folder; after the import, this is the only child expected there.
                EntityType.Create("test.customer", "customer", "Customer").RootFolder.Children.Add(contracts)
            End Using
            Dim file = Export()

            ' Reinstalling the database drops the tag, variable and entity type just created, so
            ' whatever is found after the import can only have come from the package.
            TestDatabase.Install(DbName)
            ' The reinstalled database has its own keys, so they must be loaded again before the
            ' import runs.
            LoadKeys()
            Dim result = Finish(ImportTask.Run(file))
            ' The package is deleted before the result is checked, so a failed import does not
            ' leave it in the temporary folder.
            IO.File.Delete(file)
            Assert.False(result.Failed, String.Join(vbLf, result.Messages))

            Using New DataSession
                Assert.Equal("Needs an answer today", Tag.Load("urgent").Description)
                Dim variable = SystemVariable.Load("region")
                Assert.Equal(("EU", VariableType.String, "Sales region"), (variable.Value, variable.Type, variable.Description))
                ' The entity type is loaded by its custom ID, "test.customer", through the generic
                ' element loader.
                Dim type = Sydatra.Data.Entities.ElementWithCustomId(Of EntityType, Integer).Load("test.customer")
                Dim folder = type.RootFolder.Children.Single()
                Assert.Equal(("Contracts", "TabbedForm"), (folder.Name, folder.Form.FormClass))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub APackageIsRefusedWhereItsTagsAlreadyStand()
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                ' The guard makes the tag exist whether or not an earlier test or run already
                ' added it, without adding a duplicate.
                If Tag.Load("pending") Is Nothing Then Call New Tag("pending").Persist()
            End Using
            Dim file = Export()
            ' The package is imported back into the same database, where its tag still stands, so
            ' the import task must fail.
            Dim result = Finish(ImportTask.Run(file))
            IO.File.Delete(file)

            Assert.True(result.Failed)
            ' The failure must report both what was found ("Found Tags.") and the refusal itself.
            Assert.Contains("Found Tags.", result.Messages)
            Assert.Contains("Configuration cannot be imported.", result.Messages)
        End Using
    End Sub

End Class
