Option Explicit On
Option Strict On

Imports System.Net
Imports System.Web.Mvc

Imports Sydatra.Client.Web
Imports Sydatra.Client.Web.Filters
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Client.Tasks

Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Client.Shared
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Models
Imports LorroZa.Services.Configuration
Imports LorroZa.Services.Queries

Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Public Class SettingsController
    Inherits ManageAreaController

#Region " Methods "

    <HttpGet()> _
    Function Index() As ActionResult
        ' JSON holding only the view-state id looked up under the key "SystemSettings".
        Dim result As Object = New With {.viewStateId = QueryUtility.GetViewStateId("SystemSettings")}

        Return JsonNetResult.GetResult(result)
    End Function

    <HttpPost()> _
    Function ClearCache() As ActionResult
        ' A new query service client is created for each call and used through IQueryService. On
        ' success the reply is a bare 200 with no body.
        Dim response As ServiceResponse = _
            DirectCast(New QueryServiceClient(), IQueryService).ClearCache()

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost()> _
    Function ImportConfig(ByVal uploadId As String) As ActionResult
        ' The import service is given the upload's path on disk rather than its bytes. The import
        ' runs as a task, and only the task id is returned.
        Dim filePath As String = UploadsDirectory.GetFilePath(uploadId)
        Dim response As ServiceResponse(Of TaskDTO) = _
            DirectCast(New ConfigurationServiceClient(), IConfigurationService).Import(filePath)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
    End Function

    <HttpPost()> _
    Function ExportConfig() As ActionResult
        ' Export is started as a task. The file it writes to the shared work folder is fetched
        ' afterwards through DownloadConfigFile.
        Dim response As ServiceResponse(Of TaskDTO) = _
            DirectCast(New ConfigurationServiceClient(), IConfigurationService).Export()

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
    End Function

    <HttpGet()> _
    Function DownloadConfigFile(ByVal path As String, ByVal name As String) As ActionResult
        ' Only a file in the work directory's shared folder, where the export task writes it, is sent.
        Dim sharedFolder As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(ClientEnvironment.WorkingDirectory, "Shared")) & System.IO.Path.DirectorySeparatorChar
        ' A resolved path outside the shared folder gives a rule violation message, where
        ' DownloadPackage answers with a bare 400.
        If Not System.IO.Path.GetFullPath(path).StartsWith(sharedFolder, StringComparison.OrdinalIgnoreCase) Then
            RuleViolationManager.Throw("Configuration file cannot be located.")
        End If
        ' Sent as a generic binary stream under the name the client supplied.
        Return File(path, "application/octet-stream", name)
    End Function

#End Region

End Class
