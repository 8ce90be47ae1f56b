Imports System.IO
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Explorer

Namespace Files
   ''' <summary>
   ''' Holds the metadata for a stored file. The content lives in the repository under
   ''' RepositoryName, not under the display name.
   ''' </summary>
   <Auditable()> Public Class File
      Inherits EntityBase

      ''' <summary>
      ''' Shadows the base constant; GetEntityType uses it to load this class's entity type.
      ''' </summary>
      Public Shadows Const CUSTOM_ID As String = "sys.file"
      Public Const MAX_EXTENSION_LENGTH As Integer = 21

#Region " Properties "

      Private _fileType As FileType
      Private _fileSize As Long
      Private _folder As ExplorerFolder

      Private _repoContainer As FileContainer
      Private _repoName As String

      <Auditable()> _
      Public Overridable ReadOnly Property Extension() As String
         Get
            ' Reads through the file type, so a File without one cannot report an extension.
            Return _fileType.Extension
         End Get
      End Property

      ''' <summary>Gets the file name.</summary>
      ''' <value>The file name including the extension.</value>
      Public Overridable ReadOnly Property FileName() As String
         Get
            ' The extension keeps its leading dot: Name "report" with Extension ".pdf" gives
            ' "report.pdf".
            Return Me.Name & Me.Extension
         End Get
      End Property

      ''' <summary>Retrieves the file type.</summary>
      ''' <value>The <see cref="FileType" /> object used to identify and categorize the file.</value>
      Public Overridable Property FileType() As FileType
         Get
            Return _fileType
         End Get
         Protected Set(ByVal value As FileType)
            _fileType = value
         End Set
      End Property

      ''' <summary>Gets the size of the file and its contents.</summary>
      ''' <value>A number indicating the size of the file</value>
      <Auditable()> _
      Public Overridable Property FileSize() As Long
         Get
            Return _fileSize
         End Get
         Protected Friend Set(ByVal value As Long)
            _fileSize = value
         End Set
      End Property

      ''' <summary>Gets the document type of this file.</summary>
      ''' <value>The document type of this file.</value>
      <Auditable("docTypeId")>
      Public Overridable Property DocType As DocumentType

      ''' <summary>Returns or sets the folder to which this file belongs.</summary>
      ''' <value>The folder that contains this file.</value>
      <Auditable("folderId")>
      Public Overridable Property Folder() As ExplorerFolder
         Get
            Return _folder
         End Get
         Protected Set(ByVal value As ExplorerFolder)
            _folder = value
         End Set
      End Property

      ''' <summary>
      ''' Set only by MoveTo, and only when the file already had a folder before the move.
      ''' </summary>
      Public Overridable Property HasFolderChanged As Boolean

      Public Overridable Property PreviousFolder As ExplorerFolder

#Region " Repository "

      ''' <summary>The repository where this file is stored.</summary>
      ''' <value>A valid <see cref="FileRepository"></see> object where the file is located.</value>
      ''' <remarks>This property is used to perform file I/O when requested by the object.</remarks>
      Public Overridable ReadOnly Property Repository() As FileRepository
         Get
            ' Reached through the container, so a File with no container has no repository.
            Return Me.RepositoryContainer.Repository
         End Get
      End Property

      ''' <summary>Gets or sets the container to which this file belongs.</summary>
      ''' <value>A new or existing <see cref="FileContainer" /> object.</value>
      <Auditable("ContainerId")>
      Public Overridable Property RepositoryContainer() As FileContainer
         Get
            Return _repoContainer
         End Get
         Protected Set(ByVal value As FileContainer)
            _repoContainer = value
         End Set
      End Property

      ''' <summary>Gets or sets the name of the file stored on disk.</summary>
      ''' <value>A string containing the file name on disk.</value>
      ''' <remarks>If journaling is enabled, this name may or may not differ from the file name.  The name will
      ''' be a GUID in the normal form.</remarks>
      <Auditable()>
      Public Overridable Property RepositoryName() As String
         Get
            Return _repoName
         End Get
         Protected Set(ByVal value As String)
            _repoName = value
         End Set
      End Property

      ''' <summary>The absolute path to the file.</summary>
      ''' <value>A string containing the path of the file within the repository.  This is
      ''' relative to the root path for the repository unless an absolute path is stored
      ''' for the local repository.</value>
      Public Overridable ReadOnly Property RepositoryPath() As String
         Get
            Return Path.Combine(Me.RepositoryContainer.RepositoryPath, Me.RepositoryName)
         End Get
      End Property

#End Region

#End Region

#Region " Constructors / Factory "

      ''' <summary>Creates a new <see cref="File"></see> object.</summary>
      Protected Sub New()
      End Sub

      ''' <summary>Creates a new <see cref="File"></see> object.</summary>
      ''' <param name="name">The name of the file in the virtual folder.</param>
      ''' <param name="container">The <see cref="FileContainer" /> that contains the file.</param>
      ''' <param name="fileType">The <see cref="FileType"></see> of the file.</param>
      ''' <param name="folder">The folder where the file resides.</param>
      ''' <param name="docType">The document type of the file.</param>
      ''' <remarks>A file owns a reference to its content.  Thus destroying the file destroys its content.</remarks>
      Private Sub New(name As String, container As FileContainer, fileType As FileType, folder As ExplorerFolder, docType As DocumentType)
         ' The entity type is looked up by CUSTOM_ID each time a file is constructed.
         MyBase.New(GetEntityType(), name)

         Me.RepositoryContainer = container
         ' The stored name is a fresh GUID, unrelated to the display name, so renaming a file
         ' never changes where its content is kept.
         Me.RepositoryName = Guid.NewGuid().ToString()
         Me.FileType = fileType
         Me.Folder = folder
         Me.DocType = docType
      End Sub

#End Region

      ''' <summary>
      ''' Returns False only when the file is already in dst. A first assignment from no folder
      ''' returns True but leaves HasFolderChanged and PreviousFolder unset.
      ''' </summary>
      Public Overridable Function MoveTo(dst As ExplorerFolder) As Boolean
         If dst Is Nothing Then Throw New ArgumentNullException("dst")
         If Me.Folder IsNot Nothing Then
            If Me.Folder.Id = dst.Id Then Return False
            Me.HasFolderChanged = True
            Me.PreviousFolder = Me.Folder
         End If
         Me.Folder = dst
         Return True
      End Function

      ''' <summary>Renames the file.</summary>
      ''' <param name="fileName">A string containing the new file name.</param>
      Public Overridable Sub Rename(fileName As String)
         ' The last dot splits the name: "report.final.pdf" gives name "report.final" and
         ' extension ".pdf". "README" gives extension "".
         Dim name As String = Path.GetFileNameWithoutExtension(fileName)
         Dim ext As String = Path.GetExtension(fileName)

         ' If Path.GetFileNameWithoutExtension returns an empty string, the file is considered to only be an
         ' extension so we store this as a name without an extension.
         If String.IsNullOrWhiteSpace(name) Then
            name = fileName
            ext = String.Empty
         End If

         ' Assign the name minus the extension to the name.
         Me.Name = name
         ' Switching to an extension not seen before creates and persists a new FileType.
         Me.FileType = FileType.LoadOrCreate(ext)
      End Sub

      ''' <summary>Replaces the file content with the named source.</summary>
      ''' <param name="srcName">The name of the source file.</param>
      ''' <param name="srcStream">The stream containing the new content.</param>
      Public Overridable Sub ReplaceContent(srcName As String, srcStream As Stream)
         FileRepository.ReplaceFile(srcName, srcStream, Me, True)
      End Sub

      ''' <summary>Converts the file to a new <see cref="System.IO.FileStream"></see> object.</summary>
      ''' <returns>A new <see cref="System.IO.FileStream"></see> object.</returns>
      ''' <remarks>
      ''' The caller must destroy the returned object as soon as they are finished with it.  Failure to
      ''' do so will lock the exclusively locked file until the stream object goes out of context.
      ''' </remarks>
      Public Overridable Function ToStream() As FileStream
         Return FileRepository.GetStream(Me)
      End Function

#Region " Query Interface "

      Public Shared Function GetEntityType() As EntityType
         Return ElementWithCustomId(Of EntityType, Integer).Load(File.CUSTOM_ID)
      End Function

      ''' <summary>Provides a list of files indicated by ID.</summary>
      ''' <param name="ids">The IDs used to look up the files.</param>
      ''' <returns>A list of valid, existing files.</returns>
      Public Shared Function List(ids As IEnumerable(Of Integer)) As IList(Of File)
         ' A missing or empty id list returns an empty list without running the query. Only files
         ' with status 1 are returned.
         If ids Is Nothing OrElse Not ids.Any() Then Return New List(Of File)()

         Return PersistableBase(Of EntityBase, Integer). _
            GetQuery("File.ListByIDs") _
            .SetParameterList("idlist", ids) _
            .SetInt32("status", 1) _
            .List(Of File)()
      End Function

      ''' <summary>Provides a list of files.</summary>
      ''' <param name="folderID">The ID of the folder.</param>
      ''' <param name="parentID">The parent (owner) ID.</param>
      ''' <returns>The list of files.</returns>
      Public Shared Function List(folderID As Integer, parentID As Integer) As IList(Of File)
         ' A zero folder or parent Id returns an empty list without querying.
         If folderID = 0 OrElse parentID = 0 Then Return New List(Of File)()

         Return PersistableBase(Of EntityBase, Integer).
            GetQuery("File.ListByFolder").
            SetInt32("folder", folderID).
            SetInt32("parent", parentID).
            SetInt32("status", 1).
            List(Of File)()
      End Function

      Public Shared Function Load(id As Integer) As File
         Return CurrentSession.Load(Of File)(id)
      End Function

#End Region

      ''' <summary>Deletes the file when requested.</summary>
      Protected Overrides Sub OnDelete()
         ' The base delete runs first, and the stored content is removed after it.
         MyBase.OnDelete()
         FileRepository.DeleteFile(Me)
      End Sub

      ''' <summary>Creates a new <see cref="File"></see> object with the specified parameters.</summary>
      ''' <param name="name">The name of the file to store in the virtual directory.</param>
      ''' <param name="ext">File extension for this file.</param>
      ''' <param name="container">The <see cref="FileContainer" /> where the file will be stored.</param>
      ''' <param name="folder">The folder to which this file belongs.</param>
      ''' <param name="docType">The document type of the file.</param>
      ''' <returns>A new <see cref="File"></see> object.</returns>
      ''' <remarks>The object returns indicates the virtual file system name and only represents the
      ''' metadata for the file.  The file itself has not been created yet.</remarks>
      Friend Shared Function Create(name As String, ext As String, container As FileContainer, folder As ExplorerFolder, docType As DocumentType) As File
         ' A name is required, but ext may be empty. Only metadata is built here, and no content
         ' is written.
         If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentNullException("name")
         Dim ftype = FileType.LoadOrCreate(ext)
         Return New File(name, container, ftype, folder, docType)
      End Function

   End Class

End Namespace
