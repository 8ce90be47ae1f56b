' Serves the tag list's view-state id and deletes tags through ITagService. Delete builds a
' DeleteRequest from the ids and the confirmed flag. The flag defaults to False, so a first call
' goes to the service unconfirmed.
Imports System.Web.Mvc
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Models
Imports LorroZa.Services.Tags

Public Class TagsController
	Inherits ManageAreaController

	Private _tagService As ITagService = New TagServiceClient()

	<HttpGet>
	Function Index() As ActionResult
		Return JsonNetResult.GetResult(New With {.viewStateId = QueryUtility.GetViewStateId("Tags")})
	End Function

	<HttpDelete>
	Function Delete(ByVal ids As List(Of Guid), Optional ByVal confirmed As Boolean = False) As ActionResult

		Dim result As ActionResult = Nothing
		Dim request = New DeleteRequest(ids, confirmed)
		Dim response = _tagService.DeleteTags(request)
		If response.HasError Then
			' TagInUse from the tag service becomes requiresConfirmation. Every other
			' error goes to RuleViolationManager.
			If response.Error.Code = ITagService.Error.TagInUse Then
				result = JsonNet(New With {.requiresConfirmation = True})
			Else
				RuleViolationManager.Throw(response.Error)
			End If
		Else
			' The deletion runs as a task, and only its TaskID goes back.
			result = JsonNet(New TaskStart(response.Data.TaskID))
		End If

		Return result
	End Function

End Class
