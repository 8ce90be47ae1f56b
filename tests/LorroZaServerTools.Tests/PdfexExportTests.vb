Imports System.Diagnostics
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports FileRepository = LorroZa.Core.Files.FileRepository
Imports DocumentType = LorroZa.Core.Files.DocumentType

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' PDFEX run as the README runs it (mono LorroZaToolsPDFEX.exe export DESTINATION /sv /db /un /pw, from its own
''' folder) on the configuration tests' database, where a file stands stored in an entity's folder: the export writes
''' it into the entity's folder tree, and /list names where it would go without writing it.
''' </summary>
Public Class PdfexExportTests

    Private Const DbName As String = "LorroZaConfigurationTests"
    Private Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")

    Public Sub New()
        ' The configuration tests' database, installed once, with the data layer on it.
        Dim installed As New ConfigurationTests()
    End Sub

    Private Shared Function Pdfex(ParamArray args As String()) As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim command = String.Format("""{0}"" {1} /sv:127.0.0.1,{2} /db:{3} /un:sa /pw:sa", Path.Combine(folder, "LorroZaToolsPDFEX.exe"), String.Join(" ", args), Port, DbName)
        Dim start As New ProcessStartInfo("mono", command) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(start)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, output)
            Return output
        End Using
    End Function

    <Fact>
    Public Sub AStoredFileIsExportedIntoItsEntitysFolderTreeAndListedWithoutBeingWritten()
        Dim token = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim entityID As Integer
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                ' The installation's keys, which the server's start loads before any canvas is made.
                LorroZa.Core.Settings.SystemSetting.Init()
                Dim type = EntityType.Create("test." & token, "customer", "Customer")
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, :name, 1)") _
                    .SetInt32("type", type.Id).SetString("name", "Acme " & token).ExecuteUpdate()
                entityID = EntityBase.Find("test." & token, "Acme " & token).Single()
                Dim letters As New ExplorerFolder("Letters", Nothing) With {.Form = FormType.Load("file.folder").CreateForm()}
                type.RootFolder.Children.Add(letters)
                CurrentSession.Flush()
                Dim source = Path.Combine(Path.GetTempPath(), token & ".txt")
                IO.File.WriteAllText(source, "Dear Acme")
                Dim repository = FileRepository.Load()
                Directory.CreateDirectory(repository.RootPath)
                repository.AddFile("Welcome", EntityBase.Load(entityID), letters, DocumentType.InitDefault(), source)
            End Using
        End Using
        Dim tree = Path.Combine(Path.GetTempPath(), "pdfex-" & token)

        Pdfex("export", """" & tree & """")
        Dim exported = Path.Combine(tree, $"Acme {token} ({entityID})", "$", "Letters", "Welcome.txt")
        Assert.Equal("Dear Acme", File.ReadAllText(exported))

        Dim listed = Pdfex("export", """" & tree & "-list""", "/list", "/flat")
        Assert.Contains(Path.Combine(tree & "-list", $"Acme {token} ({entityID})", "Letters", "Welcome.txt"), listed)
        Assert.False(Directory.Exists(tree & "-list"))
        Directory.Delete(tree, True)
    End Sub

End Class
