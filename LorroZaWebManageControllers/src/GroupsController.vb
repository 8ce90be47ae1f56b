' Serves the group list's view state and deletes groups through a group service client, replying
' to a delete with a TaskStart for the task the service starts.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Client.Web.Filters
Imports Sydatra.Services.CrossCutting
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services.Security
Imports Sydatra.Services.Collections


Public Class GroupsController
    Inherits ManageAreaController

    Private _groupService As IGroupService = New GroupServiceClient()

    Function Index() As ActionResult
        Dim result = New With {
            .viewStateId = QueryUtility.GetViewStateId("Groups")
        }
        Return JsonNetResult.GetResult(result)
    End Function


    <HandleTransactionless>
    Function Delete(ids As List(Of Integer)) As ActionResult

        ' RemoveReferences is always sent as True; the caller cannot turn it off.
        Dim request = New DeleteGroupsRequest With {
            .GroupIDs = New IntegerCollection(ids),
        .RemoveReferences = True
        }

        Dim result = _groupService.DeleteGroups(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNet(New TaskStart(result.Data.TaskID))
    End Function


End Class
