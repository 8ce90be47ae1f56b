Imports System.IO
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports LorroZa.Core.Resources
Imports LorroZa.Core.DataTags
Imports PD = LorroZa
Imports Sydatra.Core
Imports Sydatra.Data.Entities
Imports System.Text

Namespace Services.Resources

    ''' <summary>
    ''' Implements the IResourceFileService interface.
    ''' </summary>
    ''' <remarks></remarks>
    Friend NotInheritable Class ResourceFileService
        Inherits ServiceHost(Of PD.Services.Resources.IResourceFileService, ResourceFileService)
        Implements PD.Services.Resources.IResourceFileService

#Region " Constructors "

        ''' <summary>Initializes a new instance of the class.</summary>
        ''' <remarks></remarks>
        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Private Functions "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates a <see cref="LoadFileDTO">DTO</see> from the specified 
        ''' <paramref name="src">Resource</paramref>.
        ''' </summary>
        ''' <param name="src">Original object to load from.</param>
        ''' <param name="tags">Indicates if data tags should be applied to text files.</param>
        ''' 
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function ToLoadFileDTO(ByVal src As Resource, ByVal tags As Boolean) As PD.Services.Resources.LoadFileDTO

            ' Name and MimeType are copied in both branches; only Content and IsDynamic depend on
            ' the branch.
            Dim ret As New PD.Services.Resources.LoadFileDTO With {.Name = src.Name, .MimeType = src.MimeType}

            ' Tags are replaced only when the caller asks for them and the file is dynamic. The
            ' text is then re-encoded with TextEncoding.UTF8. Otherwise the stored bytes are
            ' returned as they are and IsDynamic keeps its default.
            If tags AndAlso src.IsDynamic Then
                ' A new session is created for each load.
                Dim session As New DataTagSession()
                Dim text As String = src.GetStringContent()
                text = session.ReplaceTags(text)
                ret.Content = TextEncoding.UTF8.GetBytes(text)
                ret.IsDynamic = True
            Else
                ret.Content = src.GetContent()
            End If

            Return ret

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates a <see cref="FileMetadataDTO">DTO</see> from the specified 
        ''' <paramref name="src">Resource</paramref>.
        ''' </summary>
        ''' <param name="src">Original object to load from.</param>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function ToFileMetadataDTO(ByVal src As Resource) As PD.Services.Resources.FileMetadataDTO

            ' The URL is the application URL followed by "/resources" and the file's path joined
            ' with "/".
            Return New PD.Services.Resources.FileMetadataDTO With {.ID = src.Id, _
                                               .Name = src.Name, _
                                               .Description = src.Description, _
                                               .IsStatic = src.IsStatic, _
                                               .IsTextFile = src.IsTextFile, _
                                               .MimeType = src.MimeType, _
                                               .URL = PD.Core.Application.URL & "/resources" & src.GetPath("/"), _
                                               .CreatedBy = src.CreatedBy, _
                                               .CreatedDate = src.CreatedDate, _
                                               .ChangedBy = src.ChangedBy, _
                                               .ChangedDate = src.ChangedDate}

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates a <see cref="LoadTextFileDTO">DTO</see> from the specified 
        ''' <paramref name="src">Resource</paramref>.
        ''' </summary>
        ''' <param name="src">Original object to load from.</param>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function ToLoadTextFileDTO(ByVal src As Resource) As PD.Services.Resources.LoadTextFileDTO

            Dim folderID As Guid? = Nothing
            ' Files at the root have no FolderID, and their FolderPath is just "Resources".
            ' Otherwise the parent's path, joined with "/", is appended.
            Dim folderPath As String = "Resources"
            If src.Parent IsNot Nothing Then
                folderID = src.Parent.ID
                folderPath &= src.Parent.GetPath("/")
            End If

            Return New PD.Services.Resources.LoadTextFileDTO With {.ID = src.Id, _
                                                                   .Name = src.Name, _
                                                                   .Content = src.GetStringContent(), _
                                                                   .FolderID = folderID, _
                                                                   .FolderPath = folderPath, _
                                                                   .MimeType = src.MimeType}

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the specified file and returns it.
        ''' </summary>
        ''' <param name="fileID">The unique identifier of the file to load.</param>
        ''' <returns>The specified resource file.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetFile(ByVal fileID As Guid) As Resource

            Dim file = Resource.Load(fileID)
            ' A missing ID and an ID that names a folder both report ResourceFileNotFound. Only
            ' the message differs.
            If file Is Nothing Then Throw New ServiceException(Services.ServiceError.ResourceFileNotFound, My.Resources.Resources.RESOURCE_FILE_NOT_FOUND)
            If file.IsFolder Then Throw New ServiceException(Services.ServiceError.ResourceFileNotFound, My.Resources.Resources.RESOURCE_IS_NOT_FILE)
            Return file

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the specified folder. If <PRE>nothing</PRE> is returned then the 
        ''' <paramref name="folderID"/> was not set.
        ''' </summary>
        ''' <param name="folderID">The unique identifier of the folder to load.</param>
        ''' <returns>The specified folder or nothing if the identifier is not set.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetFolder(ByVal folderID As Guid?) As Resource

            Dim folder As Resource = Nothing

            ' Both Nothing and Guid.Empty mean the root. The result is then Nothing, and callers
            ' pass it on as the parent for lookup and creation.
            If folderID.HasValue AndAlso folderID.Value <> Guid.Empty Then
                folder = Resource.Load(folderID.Value)
                ' A missing folder and an ID that names a file both report ResourceFolderNotFound,
                ' with different messages.
                If folder Is Nothing Then Throw New ServiceException(Services.ServiceError.ResourceFolderNotFound, My.Resources.Resources.RESOURCE_FOLDER_NOT_FOUND)
                If Not folder.IsFolder Then Throw New ServiceException(Services.ServiceError.ResourceFolderNotFound, My.Resources.Resources.RESOURCE_IS_NOT_FOLDER)
            End If

            Return folder

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Validates and returns the specified description.
        ''' </summary>
        ''' <param name="desc">The description to validate.</param>
        ''' <returns>The validated description or nothing if none specified.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function ValidateDescription(ByVal desc As String) As String

            ' Empty or whitespace-only descriptions are stored as Nothing. The 1000 limit applies
            ' after trimming.
            If String.IsNullOrWhiteSpace(desc) Then
                desc = Nothing
            Else
                desc = desc.Trim()
                If desc.Length > 1000 Then Throw New ServiceException(Services.ServiceError.ResourceFieldTooLong, My.Resources.Resources.RESOURCE_DESC_TOO_LONG, 1000)
            End If

            Return desc

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Validates and returns the specified name.
        ''' </summary>
        ''' <param name="name">The name to validate.</param>
        ''' <param name="isTextFile">Indicates if it is a text file.</param>
        ''' <returns>The validated name.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function ValidateName(ByVal name As String, ByVal isTextFile As Boolean) As String

            If String.IsNullOrWhiteSpace(name) Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_NAME_REQUIRED)
            ' The name is trimmed before the length and character checks, so the 255 limit applies
            ' to the trimmed name. The trimmed value is what callers store.
            name = name.Trim()
            If name.Length > 255 Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_NAME_TOO_LONG, 255)

            ' Intersect yields each invalid character once, in the order it first appears in the
            ' name.
            Dim invalid = name.Intersect(Path.GetInvalidFileNameChars())
            If invalid.Any() Then
                Dim text As String = GetVisible(invalid)
                Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, "Name contains invalid characters: {0}", text)
            End If

            ' Path.HasExtension is false when nothing follows the last dot, so "report." is
            ' rejected as well as "report".
            If Not Path.HasExtension(name) Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_EXT_REQUIRED)
            Dim ext As String = Path.GetExtension(name)
            ' GetExtension keeps the leading dot, so the limit of 21 allows a dot plus 20
            ' characters; for example, ".html" has a length of 5.
            If ext.Length > 21 Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_EXT_TOO_LONG, 21)
            ' The text-extension rule applies only to text files; binary files accept any
            ' extension that passes the checks above.
            If isTextFile AndAlso Not Resource.IsTextExtension(ext) Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, "Cannot create a file with a file type of '{0}'.", ext)

            Return name

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Validates that the specified name is unique within the given folder.
        ''' </summary>
        ''' <param name="parent">The parent folder for the name to be in.</param>
        ''' <param name="name">Name to be validated.</param>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Sub ValidateNameIsUnique(ByVal parent As Resource, ByVal name As String)

            ' Any entry with the name blocks it, whether a file or a folder. The error message
            ' tells the two cases apart.
            Dim found = Resource.LoadByName(parent, name)

            If found IsNot Nothing Then
                If found.IsFolder Then
                    Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_DUPLICATE_FOLDER, name)
                Else
                    Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_DUPLICATE_FILE, name)
                End If
            End If

        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Returns the string representing the visible characters in the specified 
        ''' character enumeration.
        ''' </summary>
        ''' <param name="chars">Characters to process.</param>
        ''' <returns>String with visible characters separated by spaces.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        Private Shared Function GetVisible(ByVal chars As IEnumerable(Of Char)) As String

            Dim buf As New StringBuilder()

            For Each ch In chars
                ' Control characters are dropped from the message, so a name whose only invalid
                ' characters are control characters gives an empty list. Each visible character is
                ' preceded by a space, so "<" and ">" give " < >".
                If Not Char.IsControl(ch) Then buf.Append(" ").Append(ch)
            Next

            Return buf.ToString()

        End Function

#End Region

#Region " IResourceFileService implementation "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates the specified file.
        ''' </summary>
        ''' <param name="src">File to be created.</param>
        ''' <param name="mode">Mode specifying how to handle duplicate file names.</param>
        ''' <returns>The unique identifier of the file that was created.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function AddFile(ByVal src As PD.Services.Resources.AddFileDTO, ByVal mode As PD.Services.Resources.DuplicateFileMode) As Sydatra.Services.ServiceResponse(Of Guid?) Implements PD.Services.Resources.IResourceFileService.AddFile

            ' The DTO's name is replaced with the trimmed, validated name, so lookup and creation
            ' use that form.
            src.Name = ValidateName(src.Name, False)

            Dim folder = GetFolder(src.FolderID)
            Dim file = Resource.LoadByName(folder, src.Name)

            If file IsNot Nothing Then
                ' Ignore is tested before the folder check, so with Ignore a name that matches a
                ' folder returns that folder's ID rather than raising the duplicate-folder error.
                If mode = PD.Services.Resources.DuplicateFileMode.Ignore Then Return New Sydatra.Services.ServiceResponse(Of Guid?)(file.ID)
                If file.IsFolder Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_DUPLICATE_FOLDER, src.Name)
                If mode = PD.Services.Resources.DuplicateFileMode.Fail Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_DUPLICATE_FILE, src.Name)
                ' Overwrite with Nothing content keeps the existing content. Any other mode value
                ' falls through and returns the existing file's ID unchanged.
                If mode = PD.Services.Resources.DuplicateFileMode.Overwrite AndAlso src.Content IsNot Nothing Then file.SetContent(src.Content)
            Else
                ' Content is set before Persist, so the new file is saved with its content in one
                ' step.
                file = Resource.CreateFile(folder, src.Name, Nothing)
                If src.Content IsNot Nothing Then file.SetContent(src.Content)
                file.Persist()
            End If

            Return New Sydatra.Services.ServiceResponse(Of Guid?)(file.ID)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Creates the specified text file.
        ''' </summary>
        ''' <param name="src">Text file to be created.</param>
        ''' <param name="mode">Mode specifying how to handle duplicate file names.</param>
        ''' <returns>The unique identifier of the file that was created.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function AddTextFile(ByVal src As PD.Services.Resources.AddTextFileDTO, ByVal mode As PD.Services.Resources.DuplicateFileMode) As Sydatra.Services.ServiceResponse(Of Guid?) Implements PD.Services.Resources.IResourceFileService.AddTextFile

            ' Validated as a text file, so the extension must be one that Resource accepts as
            ' text.
            src.Name = ValidateName(src.Name, True)

            Dim folder = GetFolder(src.FolderID)
            Dim file = Resource.LoadByName(folder, src.Name)

            If file Is Nothing Then
                file = Resource.CreateFile(folder, src.Name, Nothing)
                ' Content is set before Persist, as in AddFile.
                file.SetStringContent(src.Content)
                file.Persist()
            Else
                If mode = PD.Services.Resources.DuplicateFileMode.Ignore Then Return New Sydatra.Services.ServiceResponse(Of Guid?)(file.ID)
                If file.IsFolder Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_DUPLICATE_FOLDER, src.Name)
                If mode = PD.Services.Resources.DuplicateFileMode.Fail Then Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_DUPLICATE_FILE, src.Name)
                ' Overwrite replaces the text only when content is supplied. Other modes return
                ' the existing ID unchanged.
                If mode = PD.Services.Resources.DuplicateFileMode.Overwrite AndAlso src.Content IsNot Nothing Then file.SetStringContent(src.Content)
            End If

            Return New Sydatra.Services.ServiceResponse(Of Guid?)(file.ID)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a specified text file and returns it.
        ''' </summary>
        ''' <param name="fileID">The unique identifier of the file to load.</param>
        ''' <returns>The specified text file.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function LoadTextFile(ByVal fileID As Guid) As Sydatra.Services.ServiceResponse(Of PD.Services.Resources.LoadTextFileDTO) Implements PD.Services.Resources.IResourceFileService.LoadTextFile

            Dim ret As PD.Services.Resources.LoadTextFileDTO = ToLoadTextFileDTO(GetFile(fileID))
            Return New Sydatra.Services.ServiceResponse(Of PD.Services.Resources.LoadTextFileDTO)(ret)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads a specified file by its path and returns it.
        ''' </summary>
        ''' <param name="path">Path of file to be loaded.</param>
        ''' <returns>The specified file.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function LoadFileByPath(ByVal path As String) As Sydatra.Services.ServiceResponse(Of PD.Services.Resources.LoadFileDTO) Implements PD.Services.Resources.IResourceFileService.LoadFile

            ' A blank or whitespace-only path is rejected before any lookup.
            If String.IsNullOrWhiteSpace(path) Then Throw New ServiceException(Services.ServiceError.ResourcePathRequired, My.Resources.Resources.RESOURCE_PATH_REQUIRED)

            Dim file As Resource = Resource.LoadByPath(path)
            ' The requested path is attached as a tag so the failure can be traced to the input.
            If file Is Nothing Then Throw New ServiceException(Services.ServiceError.ResourceFileNotFound, My.Resources.Resources.RESOURCE_FILE_NOT_FOUND).AddTag("Path", path)
            If file.IsFolder Then Throw New ServiceException(Services.ServiceError.ResourceFileNotFound, My.Resources.Resources.RESOURCE_IS_NOT_FILE).AddTag("Path", path)

            ' Only the load by path fills in data tags. LoadFile by ID passes False and returns
            ' the stored content unchanged.
            Dim ret As PD.Services.Resources.LoadFileDTO = ToLoadFileDTO(file, True)
            Return New Sydatra.Services.ServiceResponse(Of PD.Services.Resources.LoadFileDTO)(ret)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the specified file and returns it.
        ''' </summary>
        ''' <param name="fileID">The unique identifier of the file to load.</param>
        ''' <returns>The specified file.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function LoadFile(ByVal fileID As Guid) As Sydatra.Services.ServiceResponse(Of PD.Services.Resources.LoadFileDTO) Implements PD.Services.Resources.IResourceFileService.LoadFile

            ' Returns the stored content without tag replacement, even for dynamic files.
            Dim ret As PD.Services.Resources.LoadFileDTO = ToLoadFileDTO(GetFile(fileID), False)
            Return New Sydatra.Services.ServiceResponse(Of PD.Services.Resources.LoadFileDTO)(ret)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Loads the meta data for a specified file and returns it.
        ''' </summary>
        ''' <param name="fileID">The unique identifier of the file to load.</param>
        ''' <returns>The specified file's meta data.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function LoadFileMetadata(ByVal fileID As Guid) As Sydatra.Services.ServiceResponse(Of PD.Services.Resources.FileMetadataDTO) Implements PD.Services.Resources.IResourceFileService.LoadFileMetadata

            Dim ret As PD.Services.Resources.FileMetadataDTO = ToFileMetadataDTO(GetFile(fileID))
            Return New Sydatra.Services.ServiceResponse(Of PD.Services.Resources.FileMetadataDTO)(ret)

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Saves the specified file metadata.
        ''' </summary>
        ''' <param name="src">Metadata to be saved.</param>
        ''' <returns>Service response indicating success/failure.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function SaveFileMetadata(ByVal src As PD.Services.Resources.FileMetadataDTO) As Sydatra.Services.ServiceResponse Implements PD.Services.Resources.IResourceFileService.SaveFileMetadata

            ' Validated as a non-text file. The extension check below already prevents a rename
            ' from changing the file type.
            src.Name = ValidateName(src.Name, False)
            src.Description = ValidateDescription(src.Description)

            Dim res As Resource = GetFile(src.ID)

            ' Names are compared with OrdinalIgnoreCase, so a case-only rename such as "Logo.PNG"
            ' to "logo.png" skips the extension and uniqueness checks, yet SetName below still
            ' applies the new casing.
            If Not String.Equals(src.Name, res.Name, StringComparison.OrdinalIgnoreCase) Then
                Dim newExt = Path.GetExtension(src.Name)
                Dim oldExt = Path.GetExtension(res.Name)
                ' Extensions are compared case-insensitively, so ".PNG" and ".png" count as the
                ' same.
                If Not String.Equals(newExt, oldExt, StringComparison.OrdinalIgnoreCase) Then
                    Throw New ServiceException(Services.ServiceError.ResourceNameInvalid, My.Resources.Resources.RESOURCE_EXT_CHANGED).AddTag("New", newExt).AddTag("Old", oldExt)
                End If
                ' Uniqueness is checked in the file's current parent, because metadata saves never
                ' move a file.
                ValidateNameIsUnique(res.Parent, src.Name)
            End If

            ' The name, description and static flag are always written, even when they are
            ' unchanged.
            res.SetName(src.Name)
            res.Description = src.Description
            res.IsStatic = src.IsStatic

            Return Sydatra.Services.ServiceResponse.OK

        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Saves the specified text file.
        ''' </summary>
        ''' <param name="src">Text file to be saved.</param>
        ''' <returns>Service response indicating success/failure.</returns>
        ''' <remarks></remarks>
        ''' -----------------------------------------------------------------------------
        <Sydatra.Server.Services.SessionOperation()> _
        Friend Function SaveTextFile(ByVal src As PD.Services.Resources.SaveTextFileDTO) As Sydatra.Services.ServiceResponse Implements PD.Services.Resources.IResourceFileService.SaveTextFile

            ' GetFile rejects missing IDs and folders before the content is replaced.
            GetFile(src.ID).SetStringContent(src.Content)

            Return Sydatra.Services.ServiceResponse.OK

        End Function

#End Region

    End Class

End Namespace
