' Gives the process list its view-state id under the "Processes" key, and deletes one process by
' its integer id through IProcessService, answering 200 OK or handing the error to
' RuleViolationManager.
Imports System.Web.Mvc
Imports LorroZa.Models
Imports LorroZa.Services.Processes
Imports Sydatra.Client.Web.Serialization

Public Class ProcessesController
	Inherits ManageAreaController

	Private _processService As IProcessService = New ProcessServiceClient()

	<HttpGet>
	Function Index() As ActionResult
		Return JsonNetResult.GetResult(New With {.viewStateId = QueryUtility.GetViewStateId("Processes")})
	End Function

	<HttpDelete>
	Function Delete(ByVal id As Integer) As ActionResult
		Dim response = _processService.DeleteProcess(id)
		If (response.HasError) Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
	End Function

End Class
