' Runs rule scripts for the client, selected either by script name or by script id. Both actions
' copy the same context fields into an ExecuteRequest and run it through the rule service. They
' raise any service error via RuleViolationManager and return the script response mapped to
' ScriptResponseUIO as JSON.
Imports System.Web.Mvc
Imports LorroZa.Web
Imports LorroZa.Services.Rules
Imports AutoMapper
Imports Sydatra.Client.Web
Imports Sydatra.Services

Public Class RuleController
    Inherits SharedAreaController

    Dim _ruleService As LorroZa.Services.Rules.IRuleService = New LorroZa.Services.Rules.RuleServiceClient

    <HttpPost()>
    Function ExecuteByScriptName(ByVal scriptName As String, ByVal context As ScriptExecuteContext) As ActionResult
        ' context must not be Nothing, since its fields are read directly; its Values dictionary
        ' is wrapped in a ContextValueCollection.
        Dim executeRequest As New ExecuteRequest() With {.ScriptName = scriptName, .EntityID = context.EntityId, .RowID = context.RowID, .ListExtensionID = context.ExtensionId, .EventName = context.EventName, .Context = New ContextValueCollection(context.Values)}
        Dim executeResponse As ServiceResponse(Of ScriptResponse) = _ruleService.ExecuteRules(executeRequest)

        If executeResponse.HasError Then RuleViolationManager.Throw(executeResponse.Error)

        Return Serialization.JsonNetResult.GetResult(Mapper.Map(Of LorroZa.Web.Shared.Modules.Rules.ScriptResponseUIO)(executeResponse.Data))
    End Function

    <HttpPost()>
    Function ExecuteByScriptId(ByVal scriptId As Guid, ByVal context As ScriptExecuteContext) As ActionResult
        ' Identical to ExecuteByScriptName except that ScriptID is set instead of ScriptName.
        Dim executeRequest As New ExecuteRequest() With {.ScriptID = scriptId, .EntityID = context.EntityId, .RowID = context.RowID, .ListExtensionID = context.ExtensionId, .EventName = context.EventName, .Context = New ContextValueCollection(context.Values)}
        Dim executeResponse As ServiceResponse(Of ScriptResponse) = _ruleService.ExecuteRules(executeRequest)

        If executeResponse.HasError Then RuleViolationManager.Throw(executeResponse.Error)

        Return Serialization.JsonNetResult.GetResult(Mapper.Map(Of LorroZa.Web.Shared.Modules.Rules.ScriptResponseUIO)(executeResponse.Data))
    End Function

    ''' <summary>
    ''' Model-bound body of the execute calls.
    ''' </summary>
    Class ScriptExecuteContext

        Property ScriptId As Nullable(Of Guid)
        Property ScriptName As String
        Property EntityId As Nullable(Of Int32)
        Property ExtensionId As Nullable(Of Int32)
        Property RowID As Nullable(Of Int32)
        Property EventName As String
        ''' <summary>
        ''' Values starts as an empty dictionary, so a context bound without values still passes an
        ''' empty collection.
        ''' </summary>
        Property Values As New Dictionary(Of String, Object)

    End Class

End Class
