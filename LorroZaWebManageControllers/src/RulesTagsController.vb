' Manages tags on rule scripts through IRuleScriptTagService. The bulk operations, deleting tags
' and changing tags across many scripts, return a TaskStart with the service's TaskID. Adding or
' removing tags on a single script and validating an expression answer with 200 OK. GetTags reads
' the tags for a set of scripts and returns them under tags. Every action hands a service error to
' RuleViolationManager.
Imports System.Net
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports KendoComponents = Sydatra.Client.Web.Components
Imports LorroZa.Models
Imports LorroZa.Services.Rules
Imports LorroZa.Web.Manage.Modules.Rules

Public Class RulesTagsController
	Inherits ManageAreaController

	Private _tagService As IRuleScriptTagService = New RuleScriptTagServiceClient()

	<HttpGet>
	Function Index() As ActionResult
		Return JsonNetResult.GetResult(New With {.viewStateId = QueryUtility.GetViewStateId("RuleScriptTags")})
	End Function

	<HttpDelete>
	Function DeleteTags(ByVal ids As List(Of Guid)) As ActionResult
		' The ids are wrapped in a GuidCollection so that all tags are deleted in one call, and
		' only the TaskID of that work comes back.
		Dim response = _tagService.DeleteTags(New GuidCollection(ids))
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
	End Function

	<HttpPost>
	Function ChangeTags(ByVal scriptIds As List(Of Guid), ByVal add As List(Of String),
						ByVal remove As List(Of String)) As ActionResult

		' add and remove may be posted as nothing. They are replaced with empty collections so
		' that a change which only adds, or only removes, still builds a full request.
		add = If(add, New StringCollection())
		remove = If(remove, New StringCollection())

		Dim request As New UpdateScriptTagsRequest() With {
			.ScriptIDs = New GuidCollection(scriptIds),
			.TagsAdded = New StringCollection(add),
			.TagsRemoved = New StringCollection(remove)
		}

		Dim response = _tagService.UpdateScriptTags(request)
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
	End Function

	''' <summary>
	''' Request validation is turned off for this action so that expression text with characters
	''' such as &lt; is not rejected by ASP.NET before it reaches the service.
	''' </summary>
	<HttpPost>
	<ValidateInput(False)>
	Function ValidateExpression(ByVal expression As String) As ActionResult
		' Whether the expression is valid is decided by the service alone. A rejected expression
		' arrives as a service error, and a valid one gets 200 OK with no body.
		Dim response = _tagService.ValidateExpression(expression)
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpPost>
	Function GetTags(Optional ByVal scriptIds As List(Of Guid) = Nothing) As ActionResult
		' A missing scriptIds becomes an empty list, so the service is still called, with an empty
		' GuidCollection.
		scriptIds = If(scriptIds, New List(Of Guid)())

		Dim response = _tagService.GetScriptTags(New GuidCollection(scriptIds))
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Dim uio As RuleScriptTagListUIO = Mapper.Map(Of RuleScriptTagListUIO)(response.Data)
		Return JsonNetResult.GetResult(New With {.tags = uio})
	End Function

	<HttpPost>
	Function AddScriptTags(ByVal scriptId As Guid, ByVal tags As List(Of String)) As ActionResult
		' This works on one script only and answers directly with 200 OK, unlike ChangeTags, which
		' covers many scripts and returns a task.
		Dim response As ServiceResponse = _tagService.AddScriptTags(
			scriptId, New StringCollection(tags))

		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	<HttpDelete>
	Function RemoveScriptTags(ByVal scriptId As Guid, ByVal tags As List(Of String)) As ActionResult
		Dim response As ServiceResponse = _tagService.RemoveScriptTags(
			scriptId, New StringCollection(tags))

		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

End Class
