Imports System.Net
Imports System.Web.Mvc
Imports System.Web.Mvc.Async
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Client
Imports LorroZa.Client.Shared
Imports LorroZa.Web.Resources
Imports LorroZa.Services.Licensing
Imports Sydatra.Services
Imports LorroZa.Models
Imports Sydatra.Services.Tasks
Imports LorroZa.Services.Repositories
Imports LorroZa.Services.Extensions
Imports System.Transactions
Imports Sydatra.Services.Contracts
Imports LorroZa.Services

Public Class LicensesController
    Inherits ManageAreaController

    Dim _licenseService As ILicenseService = New LicenseServiceClient()

    <HttpGet()> _
    Function Index() As ActionResult
        ' License status is flushed before the view-state id is returned, so an error from that
        ' call stops the page from opening.
        Dim response = _licenseService.FlushStatus()
        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return JsonNetResult.GetResult(New With {
            .viewStateId = "Licenses".GetViewStateId
        })
    End Function

    <HttpDelete()> _
    Function Remove(id As Guid) As ActionResult
        ' Clears the license with the given GUID; success returns an empty 200.
        Dim e = _licenseService.ClearLicense(id)
        If e.HasError Then RuleViolationManager.Throw(e.Error)
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpGet()> _
    Function Load(id As Guid) As ActionResult
        Dim res = _licenseService.GetLicense(id)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return JsonNetResult.GetResult(res.Data)
    End Function

    <HttpPost()> _
    Function Apply(id As String) As ActionResult
        ' The id is an upload identifier; UploadsDirectory resolves it to the stored file path
        ' that the import request carries.
        Dim req = New ImportRequest With {.FilePath = UploadsDirectory.GetFilePath(id)}
        Dim res = _licenseService.ApplyLicenses(req)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        ' Licenses are applied by a background task, and the client receives a TaskStart built
        ' from its id so it can follow progress.
        Return JsonNet(
            New TaskStart(res.Data.TaskID)
        )
    End Function

End Class
