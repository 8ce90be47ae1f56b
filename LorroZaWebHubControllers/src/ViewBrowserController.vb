' Hub pages for browsing views, all under the license check. Index opens one saved view, Global
' and Personal open the user's global or personal view state, and Delete removes views by ID. Each
' action calls the personal view service and turns any error into an exception before it reads the
' response data. The three page actions render the same ViewPage template and differ only in their
' model.
Imports System.Web.Mvc
Imports System.Net
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Hub.Modules
Imports LorroZa.Web.Hub.Modules.Views
Imports LorroZa.Models
Imports LorroZa.Models.Views
Imports LorroZa.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Client.Shared
Imports LorroZa.Services.Views.Personal

<LicenseCheck>
Public Class ViewBrowserController
    Inherits ViewControllerBase

    Private _service As IPersonalViewService

    Public Sub New()
        MyBase.New()
        _service = New PersonalViewServiceClient
    End Sub

    Public Function Index(ByVal viewId As String) As ActionResult
        Dim response = _service.Load(viewId)

        ' A view the user may not open (ViewNotAccessible) is raised as
        ' ResourceUnauthorizedException. Every other error code goes to RuleViolationManager.Throw.
        If (response.HasError) Then
            If (response.Error.Code = IPersonalViewService.[Error].ViewNotAccessible) Then
                Throw New ResourceUnauthorizedException
            Else
                RuleViolationManager.Throw(response.Error)
            End If
        End If

        ' Index passes an anonymous object rather than ViewPageUIO, so it can also carry the name,
        ' view type, description, view ID and ownership flag.
        Return View("~/Views/View/ViewPage.vbhtml", New With {.type = "browser", .viewStateId = response.Data.ViewStateID, .name = response.Data.Name, .viewType = response.Data.Type, .description = response.Data.Description, .viewId = response.Data.ViewID, .isOwner = response.Data.IsOwner})
    End Function

    Public Function [Global]() As ActionResult
        Dim response = _service.GetGlobalViewStateID()
        If (response.HasError) Then
            RuleViolationManager.Throw(response.Error)
        End If

        ' Here the service returns only a view state ID, so the page model holds just the type
        ' string and that ID.
        Return View("~/Views/View/ViewPage.vbhtml", New ViewPageUIO With {.Type = "global", .ViewStateId = response.Data})
    End Function

    Public Function Personal() As ActionResult
        Dim response = _service.GetPersonalViewStateID()
        If (response.HasError) Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return View("~/Views/View/ViewPage.vbhtml", New ViewPageUIO With {.Type = "personal", .ViewStateId = response.Data})
    End Function

    <HttpPost>
    Public Function Delete(ids As List(Of Integer)) As ActionResult
        ' The posted IDs are wrapped in the service's IntegerCollection to build the delete
        ' request.
        Dim request As New DeleteRequest With {.ViewIDs = New IntegerCollection(ids)}
        Dim response = _service.Delete(request)

        If (response.HasError) Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

End Class
