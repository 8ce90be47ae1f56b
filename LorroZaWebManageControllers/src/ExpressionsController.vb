' Serves the expression management endpoints, answering with JSON or a bare status code, and each
' action passes straight through to the one IExpressionService client held in a field. Index
' returns only a view-state id for the "Expressions" key. Delete and the folder actions build a
' request, call the service, and hand any error in the response to RuleViolationManager. Delete's
' confirmed flag defaults to False, so a first call goes to the service unconfirmed.
Imports System.Net
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Models
Imports LorroZa.Services.Expressions
Imports LorroZa.Web.Manage.Modules.Tags

Public Class ExpressionsController
	Inherits ManageAreaController

	''' <summary>
	''' Created along with the controller instance and shared by all of its actions.
	''' </summary>
	Private _expressionsService As IExpressionService = New ExpressionServiceClient()

	<HttpGet>
	Function Index() As ActionResult
		Return JsonNetResult.GetResult(New With {.viewStateId = QueryUtility.GetViewStateId("Expressions")})
	End Function

	<HttpDelete>
	Function Delete(ByVal ids As List(Of Guid), Optional ByVal confirmed As Boolean = False) As ActionResult

		Dim result As ActionResult = Nothing
		Dim request = New DeleteRequest(ids, confirmed)
		Dim response = _expressionsService.DeleteExpressions(request)
		If response.HasError Then
			' ExpressionInUse is answered with requiresConfirmation instead of an error. The
			' client then repeats the call with confirmed = True. TagsController checks its
			' own service's TagInUse instead, so keep each code matched to its own service.
			If response.Error.Code = IExpressionService.Error.ExpressionInUse Then
				result = JsonNet(New With {.requiresConfirmation = True})
			Else
				RuleViolationManager.Throw(response.Error)
			End If
		Else
			' Success returns only the TaskID of the started delete, wrapped in TaskStart, and not
			' the outcome of the delete.
			result = JsonNet(New TaskStart(response.Data.TaskID))
		End If

		Return result
	End Function

	<HttpGet>
	Function GetFolderExpressions(ByVal entityTypeId As Integer, _
		Optional ByVal folderId As Integer? = Nothing) As ActionResult

		' A folderId left as Nothing is passed to the service unchanged.
		Dim response = _expressionsService.GetFolderExpressions(entityTypeId, folderId)
		Dim expressions As List(Of FolderExpressionUIO) = Nothing
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' response.Data is mapped as a whole into a list of FolderExpressionUIO for the JSON body.
		expressions = Mapper.Map(Of List(Of FolderExpressionUIO))(response.Data)
		Return JsonNet(expressions)

	End Function

	<HttpPost>
	Function SetFolderExpressions(ByVal assignments As List(Of FolderExpressionAssignmentUIO)) As ActionResult

		Dim dtos As New ExpressionAssignmentCollection()
		For Each uio In assignments
			' Each UIO maps to one DTO, in the same order. An empty assignments list still calls
			' the service, with an empty collection.
			dtos.Add(Mapper.Map(Of ExpressionAssignmentDTO)(uio))
		Next

		Dim response As ServiceResponse = _expressionsService.AssignExpressions(dtos)
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

End Class
