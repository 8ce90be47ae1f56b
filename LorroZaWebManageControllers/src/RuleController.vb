Imports System.Web.Mvc
Imports AutoMapper
Imports LorroZa.Services.Rules
Imports LorroZa.Web.Manage.Modules.Rules
Imports Sydatra.Services.Collections

Public Class RuleController
    Inherits ManageAreaController

    ''' <summary>
    ''' Each action calls this client once, passes any response error to RuleViolationManager.Throw,
    ''' then maps response.Data to a UIO with AutoMapper and returns it through JsonNet.
    ''' </summary>
    Private ReadOnly _ruleService As IRuleService = New RuleServiceClient()

<HttpPost>
Function GetReferences(ByVal scriptIds As List(Of Guid)) As ActionResult
' The posted list is wrapped in a GuidCollection, the type GetReferences takes.
Dim ids As New GuidCollection(scriptIds)

' One call covers all the given script ids at once, not one call per id.
Dim response = _ruleService.GetReferences(ids)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Dim uio = Mapper.Map(Of ScriptReferencesUIO)(response.Data)

Return JsonNet(uio)
End Function

<HttpGet>
Public Function GetAuditHistory(ByVal scriptId As Guid) As ActionResult
' The fixed 25 is sent on every call, and the client cannot change it.
Dim response = _ruleService.GetAuditHistory(scriptId, 25)
If response.HasError Then
RuleViolationManager.Throw(response.Error)
End If

Dim uio = Mapper.Map(Of AuditHistoryUIO)(response.Data)

Return JsonNet(uio)
End Function

<HttpGet>
    Function GetScriptInfo(ByVal scriptId As Guid) As ActionResult
        ' LoadScript always gets False as its second argument, so the client cannot set it.
        Dim response = _ruleService.LoadScript(scriptId, False)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Dim uio = Mapper.Map(Of RuleScriptUIO)(response.Data)

        Return JsonNet(uio)
    End Function

<HttpGet>
Function GetAuditContent(ByVal auditId As Long) As ActionResult
' Audit entries are keyed by a Long auditId, not by the script's Guid.
Dim response = _ruleService.GetAuditContent(auditId)
If response.HasError Then
RuleViolationManager.Throw(response.Error)
End If

Dim uio = Mapper.Map(Of AuditContentUIO)(response.Data)

Return JsonNet(uio)
End Function

End Class
