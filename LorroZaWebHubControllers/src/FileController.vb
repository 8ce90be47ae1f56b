Imports System.Web.Mvc
Imports LorroZa.Services.Storage
Imports Sydatra.Services
Imports LorroZa.Client.Shared
Imports LorroZa.Client.Shared.Web.Filters
Imports Sydatra.Services.Tasks
Imports Sydatra.Services.Contracts
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Files
Imports AutoMapper
Imports LorroZa.Web.Core
Imports LorroZa.Web.Shared.Modules.Files
Imports Sydatra.Services.Collections
Imports LorroZa.Services.RecycleBin

Public Class FileController
    Inherits HubAreaController

    Private _storageService As IStorageService = New StorageServiceClient
    Private _recycleBinService As IRecycleBinService = New RecycleBinServiceClient
    Private _fileService As IFileService = New FileServiceClient

#Region "Actions"
    ''' <summary>
    ''' Index hands off to Download, so both routes return the same file for the same id.
    ''' </summary>
    <HttpGet>
    Function Index(id As Integer) As ActionResult
        Return Download(id)
    End Function

    <HttpGet>
    Public Function Download(id As Integer) As ActionResult
        ' The export service supplies the server path, MIME type and download name that File uses
        ' below.
        Dim exportResponse = _fileService.ExportFile(id)

        If exportResponse.HasError Then
            RuleViolationManager.Throw(exportResponse.Error)
        End If

        ' With output buffering off, ASP.NET sends the file as it is written instead of holding
        ' the whole response in memory first.
        Response.BufferOutput = False
        Return (File(exportResponse.Data.FilePath, exportResponse.Data.MimeType, exportResponse.Data.FileName))
    End Function

    <HttpPost>
    Function DownloadMultipleFiles(ids() As Integer) As ActionResult
        Dim request As New PackFilesRequest
        Dim response = New ServiceResponse(Of TaskDTO)()

        ' Each id is copied into the request's FileIDs collection; an empty array sends a request
        ' with no ids.
        For Each id In ids
            request.FileIDs.Add(id)
        Next

        Dim packResponse = _storageService.PackFiles(request)

        If packResponse.HasError Then
            RuleViolationManager.Throw(packResponse.Error)
        End If

        ' Packing runs as a task, so only its id is returned here; the package that task writes is
        ' later fetched through DownloadMultipleFilesZip.
        Return JsonNetResult.GetResult(New TaskStart(packResponse.Data.TaskID))
    End Function

    <HttpGet>
    Function DownloadMultipleFilesZip(path As String) As ActionResult
        ' Only a package in the work directory's shared folder, where the pack task writes it, is sent.
        Dim sharedFolder = System.IO.Path.GetFullPath(System.IO.Path.Combine(ClientEnvironment.WorkingDirectory, "Shared")) & System.IO.Path.DirectorySeparatorChar
        ' Both sides are made absolute first, so ".." segments cannot step outside. With a working
        ' directory "D:\Work", "D:\Work\Shared\..\x.zip" becomes "D:\Work\x.zip" and fails. The
        ' trailing separator stops "D:\Work\SharedOld\x.zip" from matching.
        If Not System.IO.Path.GetFullPath(path).StartsWith(sharedFolder, StringComparison.OrdinalIgnoreCase) Then
            ' Throw raises here, so the File call below is never reached for a path outside the
            ' folder.
            RuleViolationManager.Throw("Package file cannot be located.")
        End If
        ' hh is the 12-hour clock, so packages made at 2:05 AM and 2:05 PM get the same name.
        Dim zipName = $"{ClientEnvironment.ApplicationName} Files {DateTime.Now.ToString("yyyy-MM-dd-hh-mm")}.zip"
        Return File(path, "application/zip", zipName)
    End Function

    <HttpPost>
    Function Delete(id As List(Of Integer)) As ActionResult
        Dim request As New DeleteRequest
        request.EntityIds = id
        Dim serviceResponse = _recycleBinService.DeleteEntities(request)

        If serviceResponse.HasError Then
            RuleViolationManager.Throw(serviceResponse.Error)
        End If

        ' Deletion also runs as a task; the client receives only the task id.
        Return JsonNetResult.GetResult(New TaskStart(serviceResponse.Data.TaskID))
    End Function

    <HttpPost, ValidateModelState()>
    Function ReplaceFile(fileName As String, fileId As Integer, uploadId As String) As ActionResult
        ' uploadId is turned into a server path by UploadsDirectory. The ValidateModelState filter
        ' runs before this body.
        Dim request As New ReplaceRequest With
        {
            .FileID = fileId,
            .FileName = fileName,
            .FilePath = UploadsDirectory.GetFilePath(uploadId)
        }

        Dim response = _storageService.ReplaceFile(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        ' Only the replaced file's id is echoed back.
        Return JsonNet(New With {.id = fileId})
    End Function

    <HttpPost, ValidateModelState()>
    Function MoveFiles(fileIds As List(Of Integer), folderId As Integer) As ActionResult
        Dim request As New MoveFilesRequest() With
        {
            .FileIDs = New IntegerCollection(fileIds),
            .FolderID = folderId
        }

        Dim response = _fileService.MoveFiles(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return JsonNet(New TaskStart(response.Data.TaskID))
    End Function

    ''' <summary>
    ''' No verb attribute is given, so MVC accepts this action on any HTTP verb.
    ''' </summary>
    Public Function GetFileInfo(fileIds As List(Of Integer)) As ActionResult
        Dim request As New FileInfoRequest

        For Each fileId In fileIds
            request.FileIDs.Add(fileId)
        Next

        Dim response = _fileService.GetFileInfo(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        ' The service data is mapped element by element to FileInfoUIO by property name.
        Return JsonNet(Mapper.Map(Of List(Of FileInfoUIO))(response.Data))
    End Function

#End Region

End Class
