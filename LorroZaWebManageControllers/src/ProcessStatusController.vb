' Lists and deletes process statuses through IProcessStatusService. List copies the posted
' ListRequest fields into a ListStatusesRequest and then maps each returned DTO to a
' ProcessStatusUIO.
Imports System.Web.Mvc
Imports LorroZa.Services.Processes
Imports LorroZa.Web.Shared.Modules.Process
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization

Public Class ProcessStatusController
	Inherits ManageAreaController

	Private _processStatusService As IProcessStatusService = New ProcessStatusServiceClient()

	<HttpPost>
	Function List(ByVal request As ListRequest) As ActionResult
		Dim statuses = New List(Of ProcessStatusUIO)()
		Dim response = _processStatusService.ListStatuses(
			New ListStatusesRequest() With {
				.ProcessID = request.ProcessId, .InUse = request.InUse,
				.Keyword = request.Keyword
			})

		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' Mapping one DTO at a time keeps the service's order, and an empty Data gives an empty
		' JSON array.
		For Each dto In response.Data
			statuses.Add(Mapper.Map(Of ProcessStatusUIO)(dto))
		Next

		Return JsonNetResult.GetResult(statuses)
	End Function

	<HttpDelete>
	Function Delete(ByVal id As Integer) As ActionResult
		Dim response = _processStatusService.DeleteStatus(id)
		If (response.HasError) Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
	End Function

	''' <summary>
	''' This is bound from the posted request. ProcessId defaults to 0 and InUse to False when they
	''' are absent.
	''' </summary>
	Public Class ListRequest
		Property ProcessId() As Integer
		Property InUse() As Boolean
		Property Keyword() As String
	End Class

End Class
