' Audited entity for where files are stored on disk, together with the shared file operations that
' File calls. AddFile checks the configuration, gets a container from a named query given the
' files-per-container limit, creates the File entity, streams the content to its GUID path and
' only then persists it. ReplaceFile prunes expired copies from a Recovery folder under RootPath,
' moves the current bytes there with a timestamp prefix, then writes the new content. One shared
' lock guards the writable-path cache, container creation and creation of the default repository.
Imports System.IO
Imports Sydatra.Core.Audit
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports Sydatra.Logging

<Auditable()>
Public Class FileRepository
    Inherits ElementBase(Of FileRepository, Integer)

#Region " Constants "

    Private Const RECOVERY_PATH As String = "Recovery"
    ''' <summary>
    ''' The parentheses, dashes and dots are literal characters, so a formatted stamp has exactly as
    ''' many characters as this format string (25). RemoveOldFiles depends on that.
    ''' </summary>
    Private Const RECOVERY_FORMAT As String = "(yyyy-MM-dd HH.mm.ss.fff)"

#End Region

#Region " Properties "

    ''' <summary>
    ''' The last RootPath that passed the write probe. It is shared by all instances, so the probe
    ''' runs again only when the root path changes.
    ''' </summary>
    Private Shared VerifiedPath As String
    Private Shared ReadOnly Lock As New Object
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of FileRepository)

    <Auditable()>
    Public Overridable Property FilesPerContainer As Integer = 5000

    ''' <summary>
    ''' Measured in days by RemoveOldFiles.
    ''' </summary>
    <Auditable()>
    Public Overridable Property RecoveryAge As Integer = 3

    <Auditable()>
    Public Overridable Property RootPath As String

#End Region

#Region " Constructors "

    Protected Sub New()

    End Sub

    Protected Sub New(name As String)
        MyBase.New(name, Nothing)
    End Sub

#End Region

#Region " Methods "

    Public Overridable Function AddFile(name As String, parent As EntityBase, folder As Explorer.ExplorerFolder,
                                        docType As DocumentType, filePath As String) As File

        Dim ext As String = IO.Path.GetExtension(filePath)

        ' The extension comes from filePath, not from name, and the stream is closed once the
        ' inner AddFile returns or throws.
        Using stream As Stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return AddFile(name, ext, parent, folder, docType, stream)
        End Using

    End Function

    Private Function AddFile(name As String, ext As String, parent As EntityBase, folder As Explorer.ExplorerFolder,
                             docType As DocumentType, stream As Stream) As File
        ' The order matters. If the configuration check or the copy throws, Persist is never
        ' reached, although LoadOrCreate may already have saved a new FileType.
        Dim ex As Exception = CheckConfiguration()
        If ex IsNot Nothing Then Throw ex

        Dim container As FileContainer = GetContainer()

        Dim newFile As File = File.Create(name, ext, container, folder, docType)


        'If the repository is configured, copy the stream to the destination file.

        CopyToFile(stream, newFile)


        'Merge the file with the database.

        newFile.SetParent(parent)
        newFile.Persist()

        Return newFile
    End Function

    Public Overridable Function CheckConfiguration() As FileRepositoryException

        ' The checks run in order and the first failure is returned, not thrown, so IsConfigured
        ' can log it while the other callers throw it.
        If FilesPerContainer <= 0 Then Return New FileRepositoryException(FileRepositoryError.FilesPerFolderInvalid, "The 'Files Per Folder' setting must be greater than zero!")

        If String.IsNullOrWhiteSpace(RootPath) Then Return New FileRepositoryException(FileRepositoryError.RootPathNotConfigured, "The 'Root Path' setting is not configured!")

        If Not Directory.Exists(RootPath) Then Return New FileRepositoryException(FileRepositoryError.RootPathNotFound, "The 'Root Path' folder does not exist or is not readable!")

        SyncLock Lock
            ' A fresh path is proven writable by writing and deleting temp.txt in it. The first
            ' failure returns RootPathNotWritable and leaves VerifiedPath unchanged.
            If RootPath.Equals(VerifiedPath) = False Then
                Dim tempFilePath As String = Path.Combine(RootPath, "temp.txt")

                Try
                    IO.File.WriteAllText(tempFilePath, "test")
                    IO.File.Delete(tempFilePath)

                    VerifiedPath = RootPath
                Catch ex As Exception
                    Return New FileRepositoryException(FileRepositoryError.RootPathNotWritable, ex, "The Root Path, '" & RootPath & "', is not writable!")
                End Try

            End If
        End SyncLock

        Return Nothing
    End Function


    Public Overridable Function GetContainer() As FileContainer

        Dim query As NHibernate.IQuery = CurrentSession.GetQuery("FileRepository.GetContainer")
        query.SetInt32("id", Me.Id)
        query.SetInt32("fpc", FilesPerContainer)

        SyncLock Lock
            ' Runs under the lock so that two callers in this process that both find no container
            ' do not each create one.
            Dim container As FileContainer = query.UniqueResult(Of FileContainer)


            'Create the container if it does not exist.

            If container Is Nothing Then
                container = New FileContainer(Me)
                container.Persist()
            End If


            'Create the root directory if it does not exist, and the repository is online.

            If Directory.Exists(RootPath) Then Directory.CreateDirectory(container.RepositoryPath)


            Return container
        End SyncLock

    End Function

    Public Overridable Function IsConfigured() As Boolean
        Dim ex As Exception = CheckConfiguration()
        If ex IsNot Nothing Then
            Log.Warn(ex.Message)
            Return False
        End If

        Return True
    End Function

    Public Shared Sub DeleteFile(ByVal file As File)
        ' File.Delete does not throw when the file is already gone.
        IO.File.Delete(file.RepositoryPath())
    End Sub

    Public Shared Function GetStream(src As File) As FileStream
        Return New FileStream(src.RepositoryPath, FileMode.Open, FileAccess.Read, FileShare.Read)
    End Function

    Public Shared Function Load() As FileRepository

        ' Locked so that concurrent first calls in one process create only one "Default"
        ' repository when the query finds none.
        SyncLock Lock
            Dim repo As FileRepository = CurrentSession.GetQuery("FileRepository.Load").UniqueResult(Of FileRepository)

            If repo Is Nothing Then
                repo = New FileRepository("Default")
                repo.Persist()
            End If

            Return repo
        End SyncLock
    End Function

    ''' <summary>
    ''' Goes through the stream overload with check False, so no extension match is required here.
    ''' </summary>
    Public Shared Sub ReplaceFile(srcPath As String, dstFile As File)
        Using srcStream As Stream = New FileStream(srcPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ReplaceFile(srcPath, srcStream, dstFile, False)
        End Using
    End Sub

    Public Shared Sub ReplaceFile(srcName As String, srcStream As Stream, dstFile As File, Optional check As Boolean = True)
        If check Then
            If Not IO.Path.GetExtension(srcName).Equals(dstFile.Extension, StringComparison.OrdinalIgnoreCase) Then
                Throw New FileRepositoryException(FileRepositoryError.ExtensionMismatch, "The source and destination file extensions do not match!")
            End If
        End If

        Dim repo As FileRepository = dstFile.RepositoryContainer.Repository

        Dim ex As Exception = repo.CheckConfiguration()
        If ex IsNot Nothing Then Throw ex


        'Create the recovery directory if it does not exist.

        Dim recPath As String = Path.Combine(repo.RootPath, FileRepository.RECOVERY_PATH)
        If Directory.Exists(recPath) = False Then Directory.CreateDirectory(recPath)


        'Remove old files from the recovery directory.

        RemoveOldFiles(recPath, repo.RecoveryAge)


        'Move the current physical file to the recovery directory.

        Dim recFileName As String = Date.Now.ToString(RECOVERY_FORMAT) & " " & dstFile.RepositoryName
        Dim recFilePath As String = Path.Combine(recPath, recFileName)

        ' Throws if the current physical file is missing. After the move, the old content exists
        ' only in the recovery folder until CopyToFile writes the new one.
        IO.File.Move(dstFile.RepositoryPath, recFilePath)


        'Copy the source stream to the physical destination file.

        CopyToFile(srcStream, dstFile)
    End Sub

    Private Shared Sub CopyToFile(srcStream As Stream, dstFile As File)
        ' FileMode.Create overwrites any existing file. The copy starts at the source stream's
        ' current position and uses a 32768-byte buffer, and FileSize is taken from the bytes
        ' actually written.
        Using dstStream As Stream = New FileStream(dstFile.RepositoryPath, FileMode.Create, FileAccess.Write, FileShare.None)
            srcStream.CopyTo(dstStream, 32768)

            dstFile.FileSize = dstStream.Length
        End Using
    End Sub

    Private Shared Sub RemoveOldFiles(recPath As String, age As Integer)

        Dim now As Date = Date.Now

        For Each filePath As String In IO.Directory.GetFiles(recPath)
            Dim fileName As String = IO.Path.GetFileName(filePath)
            ' 37 is the space plus a 36-character GUID, so for example a 62-character name passes.
            ' Any other file in the folder is left alone.
            If fileName.Length <> FileRepository.RECOVERY_FORMAT.Length + 37 Then Continue For

            Dim dateStr As String = fileName.Substring(0, FileRepository.RECOVERY_FORMAT.Length)

            Dim fileDate As Date
            Try
                fileDate = Date.ParseExact(dateStr, FileRepository.RECOVERY_FORMAT, Nothing)
            Catch ex As Exception
                Continue For
            End Try

            Dim span As TimeSpan = now.Subtract(fileDate)
            ' With RecoveryAge 3, a copy 3.0 days old is kept and one 3.5 days old is deleted.
            If span.TotalDays <= age Then Continue For

            IO.File.Delete(filePath)
        Next

    End Sub

#End Region

End Class
