' Sends entities to the recycle bin through the recycle bin service, which answers with a task.
' The client receives a TaskStart holding that task id.
Imports System.Web.Mvc
Imports Sydatra.Services
Imports LorroZa.Services
Imports LorroZa.Services.RecycleBin
Imports LorroZa.Web

Public Class RecycleBinController
    Inherits SharedAreaController

    Dim _recycleBinService As IRecycleBinService = New RecycleBinServiceClient

    <HttpPost()>
    Public Function Send(ByVal ids As List(Of Int32)) As ActionResult
        Dim deleteResponse As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

        deleteResponse = _recycleBinService.DeleteEntities(New DeleteRequest() With {.EntityIds = ids})

        ' The error is checked before Data is read.
        If deleteResponse.HasError Then RuleViolationManager.Throw(deleteResponse.Error)

        Return Sydatra.Client.Web.Serialization.JsonNetResult.GetResult(New Sydatra.Client.Tasks.TaskStart(deleteResponse.Data.TaskID))

    End Function

End Class
