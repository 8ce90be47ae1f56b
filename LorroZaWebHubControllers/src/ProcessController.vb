Imports System.Web.Mvc
Imports LorroZa.Services
Imports AutoMapper
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Services.Processes
Imports LorroZa.Services.Rules
Imports LorroZa.Web.Shared.Modules.Rules

Public Class ProcessController
    Inherits HubAreaController

#Region "Read"
''' <summary>
''' Each read action creates a new service client per call, goes through its interface, raises any
''' service error and maps the data to JSON. Processes are listed per entity type, keys per process
''' and stages per key.
''' </summary>
Function GetProcesses(entityTypeId As Integer) As ActionResult
        Dim response = DirectCast(New ProcessServiceClient(), IProcessService).ListProcesses(entityTypeId)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Dim uio = Mapper.Map(Of ProcessCollectionUIO)(response.Data)
        Return (JsonNet(uio))
    End Function

    Function GetKeys(processId As Integer) As ActionResult
        ' Keys and stages are both mapped to ProcessNodeCollectionUIO, so the client receives both
        ' levels in the same node shape.
        Dim result = DirectCast(New ProcessKeyServiceClient(), IProcessKeyService).ListKeys(processId)

        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Dim uio = Mapper.Map(Of ProcessNodeCollectionUIO)(result.Data)
        Return (JsonNet(uio))
    End Function

    Function GetStages(keyId As Integer) As ActionResult
        Dim result = DirectCast(New ProcessStageServiceClient(), IProcessStageService).ListStages(keyId)

        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Dim uio = Mapper.Map(Of ProcessNodeCollectionUIO)(result.Data)
        Return (JsonNet(uio))
    End Function

#End Region

''' <summary>
''' The entity and decision IDs are sent to the decision service, and its result is mapped to
''' ScriptResponseUIO for the client to act on.
''' </summary>
Function ExecuteDecision(entityId As Integer, decisionId As Integer) As ActionResult

Dim request = New ExecuteDecisionRequest() With {.EntityID = entityId, .DecisionID = decisionId}
Dim response = DirectCast(New ProcessDecisionServiceClient(), IProcessDecisionService).ExecuteDecision(request)

If response.HasError Then
RuleViolationManager.Throw(response.Error)
End If

Dim uio = Mapper.Map(Of ScriptResponseUIO)(response.Data)
Return JsonNet(uio)
End Function
End Class
