Option Strict On
Option Explicit On

Imports System.Web
Imports System.Net
Imports System.Web.Mvc

Imports LorroZa.Models
Imports LorroZa.Web.Manage.Modules
Imports LorroZa.Services

Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Client.Web.Filters
Imports Sydatra.Services

Public Class ViewController
    Inherits ManageAreaController

#Region " Fields "

    ''' <summary>
    ''' Both service clients are created each time the controller is constructed.
    ''' </summary>
    Private _searchGroupService As LorroZa.Services.Extensions.ISearchGroupService = _
        New LorroZa.Services.Extensions.SearchGroupServiceClient
    Private _viewService As Views.IViewService = _
        New Views.ViewServiceClient

#End Region

#Region " Methods "

    <HttpPost()> _
    Function Commit(ByVal viewId As Integer) As ActionResult
        ' CommitView returns no data, so success is reported only as an empty 200 OK.
        Dim response As ServiceResponse = Me._viewService.CommitView(viewId)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpGet()> _
    Function SearchGroups(ByVal id As String) As ActionResult
        ' The two view-state ids are looked up by name through QueryUtility. The id parameter
        ' takes no part in the result.
        Dim result As Object = New With {
                                  .searchGroupsViewStateId = QueryUtility.GetViewStateId( _
                                  "SearchGroups"),
                                  .searchGroupItemsViewStateId = QueryUtility.GetViewStateId( _
                                  "SearchGroupItems")}
        Return JsonNetResult.GetResult(result)

    End Function

    <HttpGet()> _
    Function SearchItemsSelection(ByVal id As String) As ActionResult
        ' Same lookup for the column-selection view state, returned under the single key
        ' viewStateId.
        Dim result As Object = New With {.viewStateId = QueryUtility.GetViewStateId("SearchColumnSelection")}

        Return JsonNetResult.GetResult(result)
    End Function

    <HttpDelete()> _
    Function DeleteSearchGroup(ByVal id As Guid) As ActionResult
        ' The OK result is built first but is returned only if the delete succeeds, because Throw
        ' raises on error.
        Dim result As HttpStatusCodeResult = New HttpStatusCodeResult(HttpStatusCode.OK)
        Dim response As ServiceResponse = _
                     _searchGroupService.DeleteGroup(id)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error())
        End If
        Return result
    End Function

    <HttpPost()> _
    Function AddSearchItems(ByVal searchGroupId As Guid, ByVal ids As List(Of Integer)) As ActionResult
        Dim result As HttpStatusCodeResult = New HttpStatusCodeResult(HttpStatusCode.OK)
        Dim response As ServiceResponse = _
                     _searchGroupService.AddGroupItems(New Services.Extensions.AddGroupItemsRequest() With
                                                       {.GroupID = searchGroupId, _
                                                        .ColumnIDs = New HashSet(Of Integer)(ids)})
        If response.HasError Then
            RuleViolationManager.Throw(response.Error())
        End If
        Return result
    End Function

    <HttpDelete()> _
    Function DeleteSearchItems(ByVal ids As List(Of Guid)) As ActionResult
        Dim result As HttpStatusCodeResult = New HttpStatusCodeResult(HttpStatusCode.OK)
        Dim response As ServiceResponse = _
                     _searchGroupService.DeleteGroupItems(New Services.Extensions.DeleteGroupItemsRequest() With
                                                          {.ItemIDs = New HashSet(Of Guid)(ids)})
        If response.HasError Then
            RuleViolationManager.Throw(response.Error())
        End If
        Return result
    End Function

    ''' <summary>
    ''' This action has no verb attribute, so it answers any verb. The state string is returned as
    ''' is inside {state: ...}.
    ''' </summary>
    Function GetViewState(ByVal viewStateId As String) As ActionResult
        Dim response As ServiceResponse(Of String) = Me._viewService.GetViewState(viewStateId)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error())
        End If

        Return JsonNet(New With {.state = response.Data})
    End Function

    Function SetViewState(ByVal viewStateId As String, ByVal state As String) As ActionResult
        ' The state string is passed to the service as it is, with no parsing here. Success
        ' returns an empty 200 OK.
        Dim response As ServiceResponse = Me._viewService.SetViewState(viewStateId, state)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error())
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

#End Region

End Class
