' Mirrors QuickAccessController for the recent-items list of the same IWorkingSetService: add by
' name and route, list, and remove. Here each action carries an explicit HTTP verb, and Remove
' takes a single route instead of an array.
Imports System.Net
Imports System.Web.Mvc
Imports AutoMapper
Imports LorroZa.Services.Personalization
Imports LorroZa.Web.Manage.Modules.Personalization

Public Class RecentItemsController
	Inherits ManageAreaController

	Private _service As IWorkingSetService = New WorkingSetServiceClient()

	<HttpPost>
	Function Add(ByVal name As String, ByVal route As String) As ActionResult
		Dim response = _service.AddRecentItem(New WorkingSetItemDTO With {
			.Name = name, .Route = route
		})

		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpGet>
	Function List() As ActionResult
		Dim response = _service.LoadRecentItems()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Dim uio = Mapper.Map(Of WorkingSetItemCollectionUIO)(response.Data)
		Return JsonNet(uio)
	End Function

	<HttpDelete>
	Function Remove(ByVal route As String) As ActionResult
		' Only the route identifies the item to drop; the name given to Add plays no part here.
		Dim response = _service.DeleteRecentItem(route)
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

End Class
