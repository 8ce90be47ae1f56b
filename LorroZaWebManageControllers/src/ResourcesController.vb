Option Explicit On
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Web.Mvc

Imports LorroZa.Client.Shared
Imports LorroZa.Models
Imports LorroZa.Services.Resources
Imports LorroZa.Web.Manage.Modules
Imports LorroZa.Web.Manage.Modules.Resources
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Shared.Modules.Resources

Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Messages
Imports Sydatra.Services.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Shared
Imports Sydatra.Client.Shared.Workflows
Imports Sydatra.Client.Web

Public Class ResourcesController
    Inherits ManageAreaController

    ''' <summary>
    ''' Each action below calls one of these clients. A service error becomes a rule violation or a
    ''' bare 400 response.
    ''' </summary>
    Private _resourceService As IResourceService = New ResourceServiceClient
    Private _resourceFileService As IResourceFileService = New ResourceFileServiceClient
    Private _resourceFolderService As IResourceFolderService = New ResourceFolderServiceClient

#Region " Methods "

    <HttpGet()> _
    Function Index() As ActionResult
        ' Loads the top level (no folder id) with nothing expanded. This is the same request
        ' GetTreeNodes makes when both arguments are null.
        Dim nodes As ResourceTreeNodeCollectionUIO = GetNodes(Nothing, _
                  New List(Of Guid)())
        Return JsonNet(New With {.viewStateId = _
                QueryUtility.GetViewStateId("Resources"), _
                .nodes = nodes})
    End Function

    ''' <summary>
    ''' The file bytes are read from the uploads directory by upload id, not taken from the request
    ''' body. The upload id is echoed in the reply alongside the new file id, and fileMode is handed
    ''' to the service together with the file.
    ''' </summary>
    <HttpPost()>
    Function AddFile(ByVal folderId As Nullable(Of Guid), _
                      ByVal uploadId As String, _
                      ByVal file As AddFileDTO, _
                      ByVal fileMode As DuplicateFileMode) As ActionResult
        Dim result As ActionResult = Nothing
        Dim response As ServiceResponse(Of Nullable(Of Guid)) = Nothing

        ' Checked before the upload is read. Path.GetExtension returns an empty string both for
        ' "report" and for "report.", so both names are rejected.
        If String.IsNullOrEmpty(Path.GetExtension(file.Name)) Then
            RuleViolationManager.Throw( _
            "Uploaded file must have an extension.")
        End If


        ' A null result is reported below as an inaccessible upload.
        file.Content = UploadsDirectory.GetFileAsByteArray(uploadId.ToString())

        If file.Content IsNot Nothing Then
            ' Overwrites any folder id the client sent inside the DTO with the folderId argument.
            file.FolderID = folderId
            response = _resourceFileService.AddFile(file, fileMode)
            If Not response.HasError Then
                result = JsonNet(New With {.id = response.Data,
                 .uploadId = uploadId})
            Else
                RuleViolationManager.Throw(response.Error())
            End If
        Else
            RuleViolationManager.Throw( _
            "Uploaded file is inaccessible.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Flattens the loaded DTO into camel-case JSON fields, including its folder id and folder
    ''' path.
    ''' </summary>
    <HttpGet()>
    Function LoadTextFile(ByVal fileId As Guid) As ActionResult
        Dim response As ServiceResponse(Of LoadTextFileDTO) = _
         _resourceFileService.LoadTextFile(fileId)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If
        Dim data As LoadTextFileDTO = response.Data
        Return JsonNet(New With {.content = data.Content, _
                                 .folderId = data.FolderID, _
                                 .folderPath = data.FolderPath, _
                                 .id = data.ID, _
                                 .mimeType = data.MimeType, _
                                 .name = data.Name})
    End Function

    ''' <summary>
    ''' The folder id in the reply is taken from the request DTO, not from the service.
    ''' </summary>
    <HttpPost()>
    Function AddTextFile(ByVal file As AddTextFileDTO, _
                          ByVal fileMode As DuplicateFileMode) As ActionResult
        Dim result As ActionResult = Nothing
        Dim response As ServiceResponse(Of Nullable(Of Guid)) = _
         _resourceFileService.AddTextFile(file, fileMode)
        If Not response.HasError Then
            result = JsonNet(New With {.id = response.Data, _
                                       .folderId = file.FolderID})
        Else
            RuleViolationManager.Throw(response.Error())
        End If
        Return result
    End Function

    <HttpPost()>
    Function SaveTextFile(ByVal fileId As Guid, ByVal content As String) As ActionResult
        Dim response As ServiceResponse = _
         _resourceFileService.SaveTextFile(New SaveTextFileDTO() With {
                                               .ID = fileId, _
                                               .Content = content})
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If
        ' The resource cache is invalidated after the save so that later reads do not see the old
        ' content.
        ResourceCache.Invalidate()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost()>
    Function AddFolder(ByVal folder As FolderDTO) As ActionResult
        Dim result As ActionResult
        Dim response As ServiceResponse(Of Nullable(Of Guid)) = Nothing
        response = _resourceFolderService.AddFolder(folder)
        If Not response.HasError Then
            result = JsonNet(New With {.id = response.Data})
        Else
            RuleViolationManager.Throw(response.Error)
            result = New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Return result
    End Function

    <HttpGet()>
    Function GetFolderPath(ByVal folderId As Nullable(Of Guid)) As ActionResult
        Dim folderPath As List(Of FolderDTO) = New List(Of FolderDTO)
        Dim response As ServiceResponse(Of FolderCollection) = Nothing
        ' The list always starts with a made-up root entry named "Resources" whose id is
        ' Guid.Empty. The service's folders for folderId follow in the order returned. With no
        ' folderId, only the root entry is sent.
        folderPath.Add(New FolderDTO() With {
                                       .ID = New Nullable(Of Guid)(Guid.Empty), _
                                       .Name = "Resources", _
                                       .HasSubFolders = True, _
                                       .Path = "Resources"})
        If folderId.HasValue Then
            response = _resourceFolderService.GetFolderPath(folderId.Value)
            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If

            For Each itm As FolderDTO In response.Data
                folderPath.Add(itm)
            Next
        End If
        Return JsonNet(folderPath)
    End Function

    ''' <summary>
    ''' Deletion is started as a task, and the reply carries its task id. A service error here gives
    ''' a bare 400 instead of a rule violation message.
    ''' </summary>
    <HttpDelete()>
    Function DeleteResources(ByVal ids As Guid()) As ActionResult
        Dim result As ActionResult

        Dim request As DeleteRequest = _
         New DeleteRequest(ids)

        Dim response As ServiceResponse(Of TaskDTO) = _
                     _resourceService.DeleteResources(request)
        If response.HasError Then
            result = New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        Else
            ' The cache is invalidated as soon as the task is accepted.
            ResourceCache.Invalidate()
            result = JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Unpacks an uploaded package under folderId, which is passed on as RootID even when it is
    ''' null. A missing upload gives a 400 with no message.
    ''' </summary>
    <HttpPost()>
    Function AddPackage(ByVal fileName As String, ByVal uploadId As String, _
                         ByVal folderId As Nullable(Of Guid)) As ActionResult
        Dim result As ActionResult
        Dim content As Byte() = _
                         UploadsDirectory.GetFileAsByteArray(uploadId)

        If content IsNot Nothing Then

            Dim request As UnPackRequest = _
                 New UnPackRequest With {.Content = content, .FileName = fileName, _
                                         .RootID = folderId}
            Dim response As ServiceResponse(Of TaskDTO) = _
                 _resourceService.UnPackResources(request)

            If Not response.HasError Then
                ResourceCache.Invalidate()
                result = JsonNet(New UnpackTaskStart(response.Data.TaskID))
            Else
                RuleViolationManager.Throw(response.Error)
                result = New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End If

        Else
            result = New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        Return result
    End Function

    <HttpPost()>
    Function MoveResources(ByVal destinationId As Nullable(Of Guid), _
                           ByVal sourceIds As List(Of Guid)) As ActionResult
        Dim id As Guid
        Dim sourceIdList As New List(Of Object)
        Dim request As MoveRequest = _
         New MoveRequest With {.DestinationID = destinationId}
        Dim response As ServiceResponse(Of TaskDTO) = Nothing

        ' The ids are copied into the collection the MoveRequest already holds. A null
        ' destinationId is sent to the service as-is.
        For Each id In sourceIds
            request.SourceIDs.Add(id)
        Next

        response = _resourceService.MoveResources(request)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If
        ResourceCache.Invalidate()
        Return JsonNet(New MoveTaskStart(response.Data.TaskID))
    End Function

    ''' <summary>
    ''' Packing is started as a task. The package it writes to the shared work folder is fetched
    ''' afterwards through DownloadPackage.
    ''' </summary>
    <HttpPost()>
    Function GetPackage(ByVal args As GetPackageArgs) As ActionResult
        Dim request As PackRequest = _
         New PackRequest With {.FolderID = args.FolderId, _
         .ResourceIDs = New GuidCollection(args.ResourceIds)}
        Dim response As ServiceResponse(Of TaskDTO) = Nothing
        response = _resourceService.PackResources(request)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If
        Return JsonNet(New TaskStart(response.Data.TaskID))
    End Function

    ''' <summary>
    ''' Makes the same service call as LoadTextFile but returns fewer fields, leaving out the folder
    ''' id.
    ''' </summary>
    <HttpGet()>
    Function GetFileInfo(ByVal id As Guid) As ActionResult
        Dim response As ServiceResponse(Of LoadTextFileDTO) = _
         _resourceFileService.LoadTextFile(id)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If
        Return JsonNet(New With {.content = response.Data.Content, _
                                 .name = response.Data.Name, _
                                 .id = response.Data.ID, _
                                 .mimeType = response.Data.MimeType, _
                                 .folderPath = response.Data.FolderPath})
    End Function

    <HttpGet()>
    Function DownloadFile(ByVal id As Guid) As ActionResult
        Dim result As ActionResult
        Dim response As ServiceResponse(Of LoadFileDTO) = _
         _resourceFileService.LoadFile(id)
        Dim loadedFile As LoadFileDTO = response.Data
        If Not response.HasError Then
            ' The stored MIME type is sent as the content type, and the stored name becomes the
            ' download file name.
            result = File(loadedFile.Content, loadedFile.MimeType, loadedFile.Name)
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Return result
    End Function

    <HttpPost()>
    Function GetTreeNodes(ByVal folderId As Nullable(Of Guid), ByVal expanded As List(Of Guid)) As ActionResult
        ' Forwards the folder id and the client's list of expanded folder ids to GetNodes.
        Return JsonNet(GetNodes(folderId, expanded))
    End Function

    <HttpGet()>
    Function DownloadPackage(ByVal path As String, ByVal name As String) As ActionResult
        ' Only a package in the work directory's shared folder, where the pack task writes it, is sent.
        Dim sharedFolder As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(ClientEnvironment.WorkingDirectory, "Shared")) & System.IO.Path.DirectorySeparatorChar
        ' GetFullPath resolves ".." segments before the prefix test, so "C:\work\Shared\..\x.zip"
        ' becomes "C:\work\x.zip" and is refused. The trailing separator on sharedFolder keeps a
        ' sibling folder such as "SharedOther" from matching.
        If Not System.IO.Path.GetFullPath(path).StartsWith(sharedFolder, StringComparison.OrdinalIgnoreCase) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        ' The name is used only as the download file name. Formatting with "{0}" turns a null name
        ' into an empty string.
        Return File(path, "application/zip", String.Format("{0}", name))
    End Function

    Private Function GetNodes(ByVal nodeId As Nullable(Of Guid), ByVal expanded As List(Of Guid)) As ResourceTreeNodeCollectionUIO
        Dim request As TreeNodeRequest
        Dim response As ServiceResponse(Of ResourceTreeNodeCollection) = Nothing
        Dim result As ResourceTreeNodeCollectionUIO = Nothing

        ' A null list becomes empty so that the GuidCollection is always built from a list.
        expanded = If(expanded Is Nothing,
                      New List(Of Guid)(),
                      expanded)

        request = New TreeNodeRequest With {.FolderID = nodeId, _
                   .Expanded = New GuidCollection(expanded)}
        response = _resourceFolderService.GetTreeNodes(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        ' AutoMapper turns the service nodes into UI objects.
        result = AutoMapper.Mapper.Map(Of ResourceTreeNodeCollectionUIO)(response.Data)
        ' At the top level, each node in the mapped result gets Guid.Empty as its ParentId. That
        ' is the same id GetFolderPath gives its "Resources" root entry, so top-level nodes point
        ' to that root.
        If Not nodeId.HasValue Then
            For Each node As ResourceTreeNodeUIO In result
                node.ParentId = Guid.Empty
            Next
        End If

        Return result

    End Function


#End Region

#Region " Classes "

    ''' <summary>
    ''' Model-bound argument for GetPackage. ResourceIds starts as an empty list, so the
    ''' GuidCollection still gets a list when the request sends no ids.
    ''' </summary>
    Public Class GetPackageArgs

#Region " Properties "

        Public Property FolderId As Nullable(Of Guid)
        Public Property ResourceIds As New List(Of Guid)

#End Region

    End Class

#End Region

End Class
