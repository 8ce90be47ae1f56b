Imports System.Web.Mvc
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Client
Imports LorroZa.Client.Shared
Imports LorroZa.Models
Imports LorroZa.Services.Rules

''' <summary>
''' Manages rule scripts: the view state, packing into and unpacking from a package file, loading,
''' saving, formatting, deleting, tagging, and package download.
''' </summary>
Public Class RulesController
    Inherits ManageAreaController

#Region " Variables "
    ''' <summary>
    ''' The service clients are created once per controller instance; the tag service client is used
    ''' only by ChangeTags.
    ''' </summary>
    Dim _ruleService As IRuleService = New RuleServiceClient()
    Dim _ruleScripTagService As IRuleScriptTagService = New RuleScriptTagServiceClient()
#End Region


    <HttpGet()> _
    Function Index() As ActionResult

        Return JsonNetResult.GetResult(New With {
            .viewStateId = "RuleScripts".GetViewStateId
        })

    End Function

    <HttpGet()> _
    Function GetPackage() As ActionResult

        ' Packing runs as a background task, and the client follows it through the returned
        ' TaskStart; the package that task writes is served by DownloadPackage.
        Dim res = _ruleService.PackScripts()
        If res.HasError Then RuleViolationManager.Throw(res.Error)
        Return JsonNet(
            New TaskStart(res.Data.TaskID)
        )

    End Function

    ''' <summary>
    ''' No HTTP verb attribute is set, so any verb reaches this action. The upload id must resolve
    ''' to a stored file, and a Nothing path is rejected before the import request is built.
    ''' </summary>
    Function AddPackage(uploadId As String) As ActionResult

        Dim path = UploadsDirectory.GetFilePath(uploadId)
        If path Is Nothing Then RuleViolationManager.Throw("Upload file cannot be located.")
        Dim req = New ImportRequest With {.FilePath = path}
        Dim res = _ruleService.UnPackScripts(req)
        If res.HasError Then RuleViolationManager.Throw(res.Error)
        Return JsonNet(
            New TaskStart(res.Data.TaskID)
        )

    End Function

    <HttpGet()> _
    Function List() As ActionResult

        ' Returns the same view-state identifier as Index.
        Return JsonNetResult.GetResult(New With {
            .viewStateId = "RuleScripts".GetViewStateId
        })

    End Function

    <HttpGet()> _
    Function GetRuleScriptInfo(id As Guid) As ActionResult

        Dim res = _ruleService.LoadScript(id, True)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        ' Only the description, content, name and id of the loaded script are sent to the client.
        Return JsonNet(
            New With {
                .description = res.Data.Description,
                .content = res.Data.Content,
                .name = res.Data.Name,
                .id = res.Data.Id
            })

    End Function


    ''' <summary>
    ''' ValidateInput(False) lets script text containing markup-like characters pass ASP.NET request
    ''' validation.
    ''' </summary>
    <HttpPost()> _
    <ValidateInput(False)> _
    Function SaveRuleScript(id As Guid, content As String) As ActionResult

        Dim ssDto As ServiceResponse(Of ScriptContentDTO) = Nothing
        ' The stored script is loaded first so that only Content is replaced and every other field
        ' goes back to the service as stored.
        Dim rsDto As ServiceResponse(Of RuleScriptDTO) = _ruleService.LoadScript(id, False)
        Dim def As RuleScriptDTO = Nothing
        If rsDto.HasError Then RuleViolationManager.Throw(rsDto.Error)
        def = rsDto.Data
        def.Content = content
        ssDto = _ruleService.SaveScript(def, True)
        If ssDto.HasError Then RuleViolationManager.Throw(ssDto.Error)

        ' The content returned is the text the service saved, which the client uses in place of
        ' what it submitted.
        Return JsonNet(
            New With {
                .content = ssDto.Data.Content
            }
        )

    End Function

    <HttpDelete()> _
    Function DeleteRuleScript(scriptIds As List(Of Guid)) As ActionResult

        ' All the given scripts are deleted through one request that runs as a task.
        Dim req As New DeleteRulesRequest(scriptIds)
        Dim res = _ruleService.DeleteScripts(req)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return JsonNet(New TaskStart(res.Data.TaskID))

    End Function

    <HttpPost()> _
    <ValidateInput(False)> _
    Function FormatRuleScript(content As String) As ActionResult
        ' The service formats the posted text and returns it without storing anything.
        Dim res = _ruleService.FormatScript(content)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return JsonNet(
            New With {
                .content = res.Data.Content
            }
        )
    End Function

    <HttpGet()> _
    Function DownloadPackage(path As String, name As String) As ActionResult
        ' Only a package in the work directory's shared folder, where the pack task writes it, is sent.
        Dim sharedFolder = System.IO.Path.GetFullPath(System.IO.Path.Combine(ClientEnvironment.WorkingDirectory, "Shared")) & System.IO.Path.DirectorySeparatorChar
        If Not System.IO.Path.GetFullPath(path).StartsWith(sharedFolder, StringComparison.OrdinalIgnoreCase) Then RuleViolationManager.Throw("Package file cannot be located.")
        Return File(path, "application/zip", $"{name}")
    End Function

    <HttpPost()> _
    Function ChangeTags(ids As List(Of Guid), add As List(Of String), remove As List(Of String)) As ActionResult
        ' A missing add or remove list becomes empty, so a request can change one side only; for
        ' example, add {"x"} with no remove list adds tag x to each listed script.
        add = If(add, New StringCollection)
        remove = If(remove, New StringCollection)
        Dim req As New UpdateScriptTagsRequest With {
            .ScriptIDs = New GuidCollection(ids),
            .TagsAdded = New StringCollection(add),
            .TagsRemoved = New StringCollection(remove)
        }
        Dim res = _ruleScripTagService.UpdateScriptTags(req)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        ' The tag update also runs as a task, and its TaskStart is returned through
        ' JsonNetResult.GetResult.
        Return JsonNetResult.GetResult(
            New TaskStart(res.Data.TaskID)
        )
    End Function

End Class
