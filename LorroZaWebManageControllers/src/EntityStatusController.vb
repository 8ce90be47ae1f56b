' Applies a posted bulk status change to a list of entity ids: status 4 sends them to the recycle
' bin service for deletion, and any other status sets them active or inactive through the entity
' service. Both branches raise a service error through RuleViolationManager; otherwise they return
' the started task's id as JSON.
Imports System.Web.Mvc
Imports Sydatra.Client.Web.ClientResources
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services
Imports LorroZa.Services.Entities
Imports LorroZa.Services.RecycleBin

Imports Sydatra.Client.Tasks

<RequiresPrivilege("Management")>
Public Class EntityStatusController
    Inherits ManageAreaController

    Dim _entityService As Entities.IEntityService
    Dim _recycleBinService As RecycleBin.IRecycleBinService

    Public Sub New()
        _entityService = New Entities.EntityServiceClient
        _recycleBinService = New RecycleBin.RecycleBinServiceClient
    End Sub

    <HttpPost()>
    Function Change(ids As List(Of Integer), status As Integer) As ActionResult

        ' Only status 4 deletes; every other number, including unexpected ones, falls through to
        ' the activation branch.
        Select Case status
            Case 4
                Dim response = _recycleBinService.DeleteEntities(New RecycleBin.DeleteRequest With {
                                                                 .EntityIds = ids})
                If response.HasError Then
                    RuleViolationManager.Throw(response.Error)
                End If
                Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
            Case Else
                ' Active is true only for status 1, so 0, 2 or any other value except 4
                ' deactivates the entities.
                Dim response = _entityService.SetStatus(New Entities.SetStatusRequest With {
                                                        .EntityIds = ids,
                                                        .Active = status = 1})

                If response.HasError Then
                    RuleViolationManager.Throw(response.Error)
                End If

                Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
        End Select

    End Function
End Class
