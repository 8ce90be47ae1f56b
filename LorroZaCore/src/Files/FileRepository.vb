' Stores file contents on disk under a configured root folder, spreading them across containers of
' limited size, and keeps a recovery copy whenever a stored file is replaced. Adding a file checks
' the configuration, obtains a container, creates the File record and copies the bytes to its
' repository path, then sets its parent and persists it. Replacing a file moves the current copy
' to a timestamped name in a Recovery folder inside the root, prunes recovery copies older than
' RecoveryAge days, and writes the new bytes in place. A shared lock guards the write test,
' container lookup and creation, and loading of the default repository. FileRepositoryException
' carries a numeric error code that survives serialization.
Imports System.IO
Imports System.Runtime.Serialization
Imports Sydatra.Core
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports NHibernate

Namespace Files

    <Auditable()> _
    Public Class FileRepository
        Inherits ElementBase(Of FileRepository, Int32)

#Region "Constants"

        ''' <summary>
        ''' Subfolder of RootPath that receives the replaced copies.
        ''' </summary>
        Const RECOVERY_PATH As String = "Recovery"
        ''' <summary>
        ''' Every pattern here has a fixed width, so a formatted timestamp is always 25 characters
        ''' long, the same length as this string; RemoveOldFiles relies on that.
        ''' </summary>
        Const RECOVERY_FORMAT As String = "(yyyy-MM-dd HH.mm.ss.fff)"

#End Region

#Region "Fields"

        ''' <summary>
        ''' Shared by all instances, so the test write, container creation and default repository
        ''' creation are serialized across the whole process.
        ''' </summary>
        Shared ReadOnly Lock As New Object
        Shared ReadOnly Log As ILog = LogManager.GetLogger(Of FileRepository)()

        ''' <summary>
        ''' Holds the root path that last passed the write test; while RootPath still equals it, the
        ''' test file is not written again.
        ''' </summary>
        Private Shared VerifiedPath As String

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Defaults are 5000 files per container and recovery copies kept for 3 days.
        ''' </summary>
        Protected Sub New()
            FilesPerContainer = 5000
            RecoveryAge = 3
        End Sub

        Protected Sub New(name As String)
            MyBase.New(name)
            FilesPerContainer = 5000
            RecoveryAge = 3
        End Sub

#End Region

#Region "Properties"

        <Auditable()> _
        Public Overridable Property FilesPerContainer As Integer

        <Auditable()> _
        Public Overridable Property RecoveryAge As Integer

        <Auditable()> _
        Public Overridable Property RootPath As String

#End Region

#Region "Public Methods"

        Public Overridable Function AddFile(name As String, parent As EntityBase, folder As Explorer.ExplorerFolder, _
            docType As DocumentType, filePath As String) As File

            Dim ext = Path.GetExtension(filePath)
            Using stream As Stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return AddFile(name, ext, parent, folder, docType, stream)
            End Using

        End Function

        ''' <summary>
        ''' Returns the first problem found instead of throwing, so IsConfigured can log it while
        ''' AddFile and ReplaceFile throw it. Checks run from cheapest to costliest: the count, the
        ''' configured path, the existing folder, then an actual write and delete of a test file.
        ''' </summary>
        Public Overridable Function CheckConfiguration() As FileRepositoryException

            If FilesPerContainer <= 0 Then
                Return New FileRepositoryException(FileRepositoryError.FilesPerFolderInvalid, "The 'Files Per Folder' repository setting must be greater than zero!")
            End If

            If String.IsNullOrWhiteSpace(RootPath) Then
                Return New FileRepositoryException(FileRepositoryError.RootPathNotConfigured, "The 'Root Path' repository setting is not configured!")
            End If

            If Not Directory.Exists(RootPath) Then
                Return New FileRepositoryException(FileRepositoryError.RootPathNotFound, "The 'Root Path' repository folder does not exist or is not readable!")
            End If

            SyncLock Lock
                If Not RootPath.Equals(VerifiedPath) Then
                    Dim temp = Path.Combine(RootPath, "temp.txt")
                    Try
                        System.IO.File.WriteAllText(temp, "test")
                        System.IO.File.Delete(temp)
                        VerifiedPath = RootPath
                    Catch ex As Exception
                        ' The cached path is left unchanged on failure, so the next call retries
                        ' the write.
                        Return New FileRepositoryException(FileRepositoryError.RootPathNotWritable, ex, "The Root Path, '" & RootPath & "', is not writable!")
                    End Try
                End If
            End SyncLock

            Return Nothing
        End Function

        Public Overridable Function GetContainer() As FileContainer

            ' The named query receives the repository Id and FilesPerContainer; when it finds no
            ' container, a new one is created and persisted.
            Dim query = GetQuery("FileRepository.GetContainer").SetInt32("id", Id).SetInt32("fpc", FilesPerContainer)

            SyncLock Lock
                Dim result As FileContainer = query.Result(Of FileContainer)()

                If result Is Nothing Then
                    result = New FileContainer(Me)
                    result.Persist()
                End If

                ' The container's folder is created only when the root exists; CreateDirectory
                ' does nothing if the folder is already there.
                If Directory.Exists(RootPath) Then Directory.CreateDirectory(result.RepositoryPath)

                Return result
            End SyncLock

        End Function

        Public Overridable Function IsConfigured() As Boolean
            Dim ex = CheckConfiguration()
            If ex IsNot Nothing Then
                Log.Warn(ex.Message)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Failures are logged as a warning and not raised to the caller.
        ''' </summary>
        Public Shared Sub DeleteFile(file As File)
            Try
                System.IO.File.Delete(file.RepositoryPath)
            Catch ex As Exception
                Log.Warn("Failed to delete file from repository.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Opened read-only with read sharing; the caller owns the stream and must dispose it.
        ''' </summary>
        Public Shared Function GetStream(src As File) As FileStream
            Return New FileStream(src.RepositoryPath, FileMode.Open, FileAccess.Read, FileShare.Read)
        End Function

        ''' <summary>
        ''' When no repository is stored yet, one named "Default" is created and persisted.
        ''' </summary>
        Public Shared Function Load() As FileRepository

            SyncLock Lock
                Dim result As FileRepository = GetQuery("FileRepository.Load").Result(Of FileRepository)()

                If result Is Nothing Then
                    result = New FileRepository("Default")
                    result.Persist()
                End If

                Return result
            End SyncLock

        End Function

        Public Shared Sub ReplaceFile(srcPath As String, dstFile As File)
            Using stream As FileStream = New FileStream(srcPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' The extension check is skipped for this overload.
                ReplaceFile(srcPath, stream, dstFile, False)
            End Using
        End Sub

        Public Shared Sub ReplaceFile(srcName As String, srcStream As Stream, dstFile As File, Optional check As Boolean = True)

            ' The comparison ignores case, so ".PDF" matches ".pdf"; a name with no extension only
            ' matches an empty stored extension.
            If check AndAlso Not Path.GetExtension(srcName).Equals(dstFile.Extension, StringComparison.OrdinalIgnoreCase) Then
                Throw New FileRepositoryException(FileRepositoryError.ExtensionMismatch, "The source and destination file extensions do not match!")
            End If

            Dim repo = dstFile.RepositoryContainer.Repository
            Dim ex As Exception = repo.CheckConfiguration()
            If ex IsNot Nothing Then Throw ex

            Dim recPath = Path.Combine(repo.RootPath, RECOVERY_PATH)
            If Not Directory.Exists(recPath) Then Directory.CreateDirectory(recPath)

            ' Pruning runs before the new recovery copy is added.
            RemoveOldFiles(recPath, repo.RecoveryAge)

            Dim recName = DateTime.Now.ToString(RECOVERY_FORMAT) & " " & dstFile.RepositoryName
            Dim recFile = Path.Combine(recPath, recName)

            ' The current file is moved, not copied, so if the copy below fails the old content
            ' remains only in the Recovery folder.
            System.IO.File.Move(dstFile.RepositoryPath, recFile)

            CopyToFile(srcStream, dstFile)

        End Sub

        ''' <summary>
        ''' The caller's stream is read from its current position to the end.
        ''' </summary>
        Private Function AddFile(name As String, ext As String, parent As EntityBase, _
            folder As Explorer.ExplorerFolder, docType As DocumentType, stream As Stream) As File

            Dim ex As Exception = CheckConfiguration()
            If ex IsNot Nothing Then Throw ex

            Dim container = GetContainer()
            Dim newFile = File.Create(name, ext, container, folder, docType)

            ' Bytes are written before the parent is set and the record persisted, so a record is
            ' saved only after its contents are on disk.
            CopyToFile(stream, newFile)

            newFile.SetParent(parent)
            newFile.Persist()
            Return newFile
        End Function

        Private Shared Sub CopyToFile(srcStream As Stream, dstFile As File)

            Using dstStream As FileStream = New FileStream(dstFile.RepositoryPath, FileMode.Create, FileAccess.Write, FileShare.None)

                ' Copies in 32 KB chunks. FileMode.Create above truncates any existing file at the
                ' path, and the recorded size is read from the written stream.
                srcStream.CopyTo(dstStream, 32768)
                dstFile.FileSize = dstStream.Length

            End Using

        End Sub

        Private Shared Sub RemoveOldFiles(recPath As String, age As Integer)

            Dim now = DateTime.Now

            For Each filePath In Directory.EnumerateFiles(recPath)
                Dim fileName = Path.GetFileName(filePath)
                ' Only names in the shape ReplaceFile produces are considered: 25 timestamp
                ' characters plus 37 more, so 62 characters in all. Any other file is left alone.
                If fileName.Length <> RECOVERY_FORMAT.Length + 37 Then Continue For

                Dim recDate = fileName.Substring(0, RECOVERY_FORMAT.Length)
                Dim fileDate As DateTime
                Try
                    ' A name of the right length whose prefix does not parse as the timestamp is
                    ' skipped.
                    fileDate = DateTime.ParseExact(recDate, RECOVERY_FORMAT, Nothing)
                Catch ex As Exception
                    Continue For
                End Try

                Dim delta = now.Subtract(fileDate)
                ' Deletes only copies strictly older than the age. Example: with age 3, a copy
                ' made 3.5 days ago has TotalDays 3.5 and is deleted, while one made 2 days ago
                ' stays.
                If delta.TotalDays > age Then System.IO.File.Delete(filePath)

            Next

        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class FileRepositoryException
        Inherits CoreException

#Region "Properties"

        ''' <summary>
        ''' Holds the FileRepositoryError value as an integer, so it serializes as a plain number.
        ''' </summary>
        Private _Code As Integer
        Public ReadOnly Property Code As Integer
            Get
                Return _Code
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New(code As FileRepositoryError, message As String)
            MyBase.New(message)
            _Code = code
        End Sub

        Public Sub New(code As FileRepositoryError, format As String, ParamArray args As Object())
            MyBase.New(format, args)
            _Code = code
        End Sub

        Public Sub New(code As FileRepositoryError, innerEx As Exception, message As String)
            MyBase.New(innerEx, message)
            _Code = code
        End Sub

        Public Sub New(code As FileRepositoryError, innerEx As Exception, format As String, ParamArray args As Object())
            MyBase.New(innerEx, format, args)
            _Code = code
        End Sub

        ''' <summary>
        ''' Reads back the "Code" entry written by GetObjectData; both must use the same name.
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
            _Code = info.GetInt32("Code")
        End Sub

#End Region

#Region "Public Methods"

        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            info.AddValue("Code", Code)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

    End Class

End Namespace
