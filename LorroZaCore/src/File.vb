' Entity for one stored file. Its display name, type, size, folder and document type are kept as
' audited entity data, and its bytes sit on disk under the container path with a GUID name.
' FileRepository creates files through the friend Create factory, copies the content to
' RepositoryPath and then persists the entity. Rename and MoveTo change only metadata. Reading,
' replacing and deleting the bytes are handled by FileRepository's shared methods, and deleting
' the entity removes the physical file after the base delete runs.
Imports NHibernate.Criterion
Imports System.Collections.Generic
Imports System.IO
Imports Sydatra.Core.Audit
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

<Auditable()> _
Public Class File
    Inherits EntityBase

#Region " Constants "

    Public Const CUSTOM_ID As String = "sys.file"

#End Region

#Region " Properties "

    Private _fileType As FileType
    <Auditable()>
    Public Overridable ReadOnly Property Extension As String
        Get
            ' Depends on FileType being set; the extension keeps its leading dot as
            ' Path.GetExtension returns it.
            Return _fileType.Extension
        End Get
    End Property

    Public Overridable ReadOnly Property FileName As String
        Get
            ' For example, Name "report" with a FileType of ".pdf" gives "report.pdf".
            Return Name & Extension
        End Get
    End Property

    Public Overridable Property FileType As FileType
        Get
            Return _fileType
        End Get
        Protected Set(value As FileType)
            _fileType = value
        End Set
    End Property

    Private _fileSize As Long
    <Auditable()>
    Public Overridable Property FileSize As Long
        Get
            Return _fileSize
        End Get
        Protected Friend Set(value As Long)
            _fileSize = value
        End Set
    End Property

    <Auditable("docTypeId")>
    Public Overridable Property DocType As DocumentType

    Private _folder As Explorer.ExplorerFolder
    <Auditable("folderId")>
    Public Overridable Property Folder As Explorer.ExplorerFolder
        Get
            Return _folder
        End Get
        Protected Set(value As Explorer.ExplorerFolder)
            _folder = value
        End Set
    End Property

    ''' <summary>
    ''' MoveTo sets both of these only when the file already had a folder and the new one differs by
    ''' Id.
    ''' </summary>
    Public Overridable Property HasFolderChanged As Boolean
    Public Overridable Property PreviousFolder As Explorer.ExplorerFolder


    Private _repoContainer As FileContainer
    Public Overridable ReadOnly Property Repository As FileRepository
        Get
            Return RepositoryContainer.Repository
        End Get
    End Property
    <Auditable("ContainerId")>
    Public Overridable Property RepositoryContainer As FileContainer
        Get
            Return _repoContainer
        End Get
        Protected Set(value As FileContainer)
            _repoContainer = value
        End Set
    End Property

    Private _repoName As String
    <Auditable()>
    Public Overridable Property RepositoryName As String
        Get
            Return _repoName
        End Get
        Protected Set(value As String)
            _repoName = value
        End Set
    End Property

    Public Overridable ReadOnly Property RepositoryPath As String
        Get
            ' The physical name is the GUID from the constructor, not the display name, so Rename
            ' never touches the file on disk.
            Return Path.Combine(RepositoryContainer.RepositoryPath, RepositoryName)
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

    Private Sub New(name As String, container As FileContainer, fileType As FileType,
                    folder As Explorer.ExplorerFolder, docType As DocumentType)

        MyBase.New(GetEntityType, name)

        Me.RepositoryContainer = container
        ' A new GUID per file keeps physical names unique inside a container, whatever display
        ' names users choose.
        Me.RepositoryName = Guid.NewGuid.ToString
        Me.FileType = fileType
        Me.Folder = folder
        Me.DocType = docType

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns False without changes when dst has the same Id as the current folder. A first
    ''' assignment from no folder returns True but does not mark a folder change.
    ''' </summary>
    Public Overridable Function MoveTo(ByVal dst As Explorer.ExplorerFolder) As Boolean
        If dst Is Nothing Then Throw New ArgumentNullException("dst")

        If Me.Folder IsNot Nothing Then
            If Me.Folder.Id = dst.Id Then Return False
            Me.HasFolderChanged = True
            Me.PreviousFolder = Me.Folder
        End If

        Me.Folder = dst
        Return True
    End Function

    ''' <summary>
    ''' "report.pdf" becomes Name "report" with type ".pdf". For ".gitignore" the base comes back
    ''' empty, so the whole string becomes the name and the type is the empty extension. The stored
    ''' bytes are not renamed or checked.
    ''' </summary>
    Public Overridable Sub Rename(ByVal fileName As String)
        Dim fileBase As String = Path.GetFileNameWithoutExtension(fileName)
        Dim ext As String = Path.GetExtension(fileName)

        If String.IsNullOrWhiteSpace(fileBase) Then
            fileBase = fileName
            ext = String.Empty
        End If


        Me.Name = fileBase
        Me.FileType = FileType.LoadOrCreate(ext)
    End Sub

    Public Overridable Sub ReplaceContent(srcName As String, srcStream As Stream)
        ' Passes check as True, so FileRepository throws ExtensionMismatch unless srcName has this
        ' file's extension, compared without regard to case.
        FileRepository.ReplaceFile(srcName, srcStream, Me, True)
    End Sub

    Public Overridable Function ToStream() As FileStream
        Return FileRepository.GetStream(Me)
    End Function

    Public Shared Function GetEntityType() As EntityType
        Return ElementWithCustomId(Of EntityType, Integer).Load(File.CUSTOM_ID)
    End Function

    Public Shared Function List(ids As IEnumerable(Of Integer)) As IList(Of File)
        ' A null or empty ID list returns an empty list without running the query.
        If ids Is Nothing OrElse Not ids.Any Then Return New List(Of File)

        Dim query = CurrentSession.GetQuery("File.ListByIDs")
        query.SetParameterList("idlist", ids)
        query.SetInt32("status", Status.Normal)

        Return query.List(Of File)
    End Function

    Public Shared Function List(folderID As Integer, parentID As Integer) As IList(Of File)

        ' Either ID being zero returns an empty list without querying.
        If folderID = 0 OrElse parentID = 0 Then Return New List(Of File)

        Dim query = CurrentSession.GetQuery("File.ListByFolder")
        query.SetInt32("folder", folderID)
        query.SetInt32("parent", parentID)
        query.SetInt32("status", Status.Normal)

        Return query.List(Of File)

    End Function

    Public Shared Function Load(id As Integer) As File
        Return CurrentSession.Load(Of File)(id)
    End Function

    ''' <summary>
    ''' The base delete runs first, and only then is the physical file at RepositoryPath removed.
    ''' </summary>
    Protected Overrides Sub OnDelete()
        MyBase.OnDelete()
        FileRepository.DeleteFile(Me)
    End Sub

    Friend Shared Function Create(name As String, ext As String, container As FileContainer,
                                  folder As Explorer.ExplorerFolder, docType As DocumentType) As File

        ' A null ext is rejected later by FileType.LoadOrCreate with its own
        ' ArgumentNullException.
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentNullException("name")

        Dim fileType As FileType = FileType.LoadOrCreate(ext)

        Return New File(name, container, fileType, folder, docType)
    End Function

#End Region

End Class
