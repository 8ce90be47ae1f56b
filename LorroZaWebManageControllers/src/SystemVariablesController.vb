Imports System.Web.Mvc
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Models
Imports LorroZa.Services.Variables

Public Class SystemVariablesController
	Inherits ManageAreaController

	''' <summary>
	''' The variable service client is created per controller instance and is used only by Delete.
	''' </summary>
	Private _variableService As IVariableService = New VariableServiceClient()

	<HttpGet>
	Function Index() As ActionResult
		Return JsonNetResult.GetResult(New With {.viewStateId = QueryUtility.GetViewStateId("Variables")})
	End Function

	<HttpDelete>
	Function Delete(ByVal ids As List(Of Guid)) As ActionResult
		' Only the success branch assigns result.
		Dim result As ActionResult = Nothing
		' Unlike the tag and expression deletes, there is no confirmed flag and no in-use case, so
		' every error goes to RuleViolationManager.Throw.
		Dim response As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) = _variableService.DeleteVariables(New GuidCollection(ids))
		If (response.HasError) Then
			RuleViolationManager.Throw(response.Error)
		Else
			' Deletion runs as a task, and the client gets its TaskID.
			result = JsonNet(New TaskStart(response.Data.TaskID))
		End If

		' On the error branch, result is still Nothing if this line is reached.
		Return result
	End Function

End Class
