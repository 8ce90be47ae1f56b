' Manages data loader jobs through a data loader service client. It starts jobs from files already
' in the uploads directory, deletes jobs, and sends a job's source or output file back as a
' download. Creation and the delete actions hand errors to RuleViolationManager.Throw; creation
' replies with a TaskStart carrying the task ID, and deletions reply with a bare 200 status.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services.CrossCutting
Imports Sydatra.Services.Tasks
Imports LorroZa.Client.Shared
Imports LorroZa.Services.DataLoader
Imports Sydatra.Services.Collections
Imports System.Net


Public Class DataLoadController
    Inherits ManageAreaController
    Private _dataLoaderService As IDataLoaderService = New DataLoaderServiceClient()

    Function Index() As ActionResult
        Dim result = New With {
            .viewStateId = Models.QueryUtility.GetViewStateId("DataLoaderJobs")
        }

        Return JsonNetResult.GetResult(result)
    End Function

    <HttpPost>
    Public Function CreateJob(uploadId As String, uploadName As String, validateOnly As Boolean) As ActionResult

        ' The stored upload is named by its ID plus the extension of the original name, e.g.
        ' uploadId "a1" and uploadName "data.xlsx" give "a1.xlsx".
        Dim uploadFileName = uploadId & IO.Path.GetExtension(uploadName)
        ' The name must equal its own file-name part and must not be "." or "..". Anything with a
        ' directory part, such as "../a1.xlsx" (whose file-name part is "a1.xlsx"), is refused
        ' with 400 before the uploads directory is read.
        If uploadFileName <> IO.Path.GetFileName(uploadFileName) OrElse uploadFileName = "." OrElse uploadFileName = ".." Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        ' The whole file is read into memory and sent under the original upload name, not the
        ' stored one.
        Dim request = New DataLoaderRequest With {
            .Content = UploadsDirectory.GetFileAsByteArray(uploadFileName),
            .Name = uploadName,
            .ValidateOnly = validateOnly
        }

        Dim result = _dataLoaderService.CreateJob(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpDelete>
    Function DeleteJobs(ids As List(Of Guid)) As ActionResult
        Dim request = New DeleteJobRequest(ids)

        Dim result = _dataLoaderService.DeleteJobs(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function


    <HttpDelete>
    Public Function DeleteAllJobs() As ActionResult
        Dim result = _dataLoaderService.DeleteAllJobs()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpGet>
    Public Function GetSourceFile(id As Guid) As ActionResult
        Dim result = _dataLoaderService.GetSourceFile(id)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        ' File serves the path the service returns with its MIME type, and the file name argument
        ' makes the browser treat it as a download under that name.
        Return File(result.Data.FilePath, result.Data.MimeType, result.Data.FileName)
    End Function

    <HttpGet>
    Public Function GetOutputFile(id As Guid) As ActionResult

        Dim result = _dataLoaderService.GetOutputFile(id)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return File(result.Data.FilePath, result.Data.MimeType, result.Data.FileName)
    End Function
End Class
