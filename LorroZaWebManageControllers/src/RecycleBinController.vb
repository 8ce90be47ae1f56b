' Serves the recycle bin's view state and forwards purge and restore requests for recycled
' entities to a recycle bin service client. Each change first passes any error to
' RuleViolationManager.Throw, then replies with a TaskStart carrying the task ID the service
' returns.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services.Collections
Imports Sydatra.Services.CrossCutting
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services.RecycleBin

Public Class RecycleBinController : Inherits ManageAreaController

    Private _recycleBinService As IRecycleBinService = New RecycleBinServiceClient()

    <HttpGet>
    Function Index() As ActionResult

        Dim result = New With {
            .viewStateId = QueryUtility.GetViewStateId("RecycleBin")
        }

        Return JsonNetResult.GetResult(result)
    End Function

    <HttpDelete>
    Function Delete(ids As List(Of Integer), Optional removeReferences As Boolean = False) As ActionResult
        ' removeReferences defaults to False, so RemoveActiveReferences is sent as False unless
        ' the client asks otherwise.
        Dim req = New PurgeRequest With {
         .EntityIds = ids,
         .RemoveActiveReferences = removeReferences
     }

        Dim result = _recycleBinService.PurgeEntities(req)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpPost>
    Function Restore(ids As List(Of Integer)) As ActionResult
        Dim req = New RestoreRequest With {
         .EntityIds = ids
     }

        Dim result = _recycleBinService.RestoreEntities(req)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpDelete>
    Public Function Empty(Optional removeReferences As Boolean = False) As ActionResult

        ' Uses the same PurgeEntities call as Delete but leaves EntityIds unset, so the request
        ' names no entities; only RemoveActiveReferences is given.
        Dim request = New PurgeRequest With {
            .RemoveActiveReferences = removeReferences
        }

        Dim result = _recycleBinService.PurgeEntities(request)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function
End Class
