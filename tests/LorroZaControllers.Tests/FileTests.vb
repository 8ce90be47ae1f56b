Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Sydatra.Core.Security
Imports LorroZa.Client.Shared
Imports LorroZa.Core
Imports FileRepository = LorroZa.Core.Files.FileRepository
Imports DocumentType = LorroZa.Core.Files.DocumentType
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Web.Hub.Controllers

''' <summary>
''' Stored files downloaded, packed into a zip, replaced and moved through the Hub's file controller behind its
''' licence check, on the server's file and storage services and the file repository of the installed database.
''' </summary>
Public Class FileTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>An entity with two file folders, and the named text files stored in the first.</summary>
    Private Shared Function Store(ParamArray files As (Name As String, Text As String)()) As (Letters As Integer, Archive As Integer, FileIDs As Integer())
        Using CurrentUser.AsUser("admin")
            Dim customID = "test." & Guid.NewGuid().ToString("N")
            Dim rootID, entityID As Integer
            Using New DataSession
                Dim type = EntityType.Create(customID, "customer", "Customer")
                CurrentSession.CreateSQLQuery("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (:type, 'Acme', 1)").SetInt32("type", type.Id).ExecuteUpdate()
                rootID = type.RootFolder.Id
                entityID = EntityBase.Find(customID, "Acme").Single()
            End Using
            ' Two file folders named Letters and Archive are created under the root. The first
            ' receives the files, and the second is the move target.
            Dim folders = {"Letters", "Archive"}.Select(Function(name) New ExplorerModelServiceClient().AddFolder(
                New AddFolderRequest With {.ParentID = rootID, .Name = name, .IsActive = True, .FormTypeID = "file.folder"}).Data.Value).ToArray()
            Using New DataSession
                Dim repository = FileRepository.Load()
                ' The repository's root path is created first so AddFile has somewhere to store.
                ' CreateDirectory does nothing when the folder already exists.
                Directory.CreateDirectory(repository.RootPath)
                Dim ids = files.Select(Function(f)
                                           ' Each text goes to its own randomly named temporary
                                           ' file, which AddFile takes as the source.
                                           Dim source = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
                                           File.WriteAllText(source, f.Text)
                                           ' Every file is stored under the test entity in the
                                           ' Letters folder with the default document type, and
                                           ' its ID is kept in the given order.
                                           Return repository.AddFile(f.Name, EntityBase.Load(entityID), Explorer.ExplorerFolder.Load(folders(0)), DocumentType.InitDefault(), source).Id
                                       End Function).ToArray()
                Return (folders(0), folders(1), ids)
            End Using
        End Using
    End Function

    Private Shared Function Download(id As Integer) As String
        ' Download writes the file to the response, and Host.Body then holds those bytes, decoded
        ' as UTF-8 to compare with the stored text.
        Host.Invoke(New FileController(), "Download", "admin", New With {id}, invoker:=New Server.BehindLicenceCheck)
        Return Encoding.UTF8.GetString(Host.Body)
    End Function

    <Fact>
    Public Sub AStoredFileIsDownloadedAloneAndWithAnotherInAZip()
        Dim stored = Store(("Welcome", "Dear Acme"), ("Invoice", "Total: 12"))
        Assert.Equal("Dear Acme", Download(stored.FileIDs(0)))

        ' Packing runs as a job, and Server.Finish gives its status. Polled is used as the message
        ' if the job reports a failure, and the zip's path comes from the status's Tags.
        Dim packed = Server.Finish(Host.Invoke(New FileController(), "DownloadMultipleFiles", "admin", New With {.ids = stored.FileIDs}, "POST", New Server.BehindLicenceCheck))
        Assert.False(packed.Status("Failed").ToObject(Of Boolean)(), packed.Polled)
        Host.Invoke(New FileController(), "DownloadMultipleFilesZip", "admin", New With {.path = packed.Status("Tags")("path").ToString()}, invoker:=New Server.BehindLicenceCheck)

        Using zip As New ZipArchive(New MemoryStream(Host.Body))
            ' The entries are sorted before comparing, so the order inside the zip does not
            ' matter. Each entry is compared as its name and content together.
            Assert.Equal({"Invoice.txt|Total: 12", "Welcome.txt|Dear Acme"},
                         zip.Entries.Select(Function(e) e.Name & "|" & New StreamReader(e.Open()).ReadToEnd()).OrderBy(Function(e) e))
        End Using
    End Sub

    <Fact>
    Public Sub AFileOutsideTheSharedFolderIsNotSentAsTheZip()
        ' A zip-named file written to the temporary folder lies outside the shared folder, so the
        ' download must refuse it with RuleViolation.
        Dim outside = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        File.WriteAllText(outside, "not a package")
        Assert.Throws(Of LorroZa.Web.RuleViolation)(Sub() Host.Invoke(New FileController(), "DownloadMultipleFilesZip", "admin", New With {.path = outside}, invoker:=New Server.BehindLicenceCheck))
    End Sub

    <Fact>
    Public Sub AReplacedFileIsDownloadedAnewAndMovedFilesStandInTheirNewFolder()
        Dim stored = Store(("Welcome", "Dear Acme"), ("Invoice", "Total: 12"))
        Directory.CreateDirectory(ClientEnvironment.UploadsDirectory)
        Dim uploadId = Guid.NewGuid().ToString("N")
        ' The upload is written to UploadsDirectory under a random ID, which ReplaceFile receives
        ' as uploadId.
        File.WriteAllText(Path.Combine(ClientEnvironment.UploadsDirectory, uploadId), "Dear Acme Ltd")

        Host.Invoke(New FileController(), "ReplaceFile", "admin", New With {.fileName = "welcome.txt", .fileId = stored.FileIDs(0), uploadId}, "POST", New Server.BehindLicenceCheck)
        ' The same file ID now downloads the new content.
        Assert.Equal("Dear Acme Ltd", Download(stored.FileIDs(0)))

        ' Both files are moved to the Archive folder as a job, and its status is read through
        ' Server.Finish like the packing job.
        Dim moved = Server.Finish(Host.Invoke(New FileController(), "MoveFiles", "admin", New With {.fileIds = stored.FileIDs.ToList(), .folderId = stored.Archive}, "POST", New Server.BehindLicenceCheck))
        Assert.False(moved.Status("Failed").ToObject(Of Boolean)(), moved.Polled)
        Using New DataSession
            ' Each file is reloaded in a new session, and every one must now stand in the Archive
            ' folder.
            Assert.All(stored.FileIDs, Sub(id) Assert.Equal(stored.Archive, LorroZa.Core.Files.File.Load(id).Folder.Id))
        End Using
    End Sub

End Class
