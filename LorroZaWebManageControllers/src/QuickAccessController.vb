' Manages the quick-access entries of the working set through IWorkingSetService. It adds one
' entry by name and route, lists all entries, and removes several by route in a single call.
Imports System.Net
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Services.Personalization
Imports LorroZa.Web.Manage.Modules.Personalization

Public Class QuickAccessController
	Inherits ManageAreaController

	Private _service As IWorkingSetService = New WorkingSetServiceClient()

	Function Add(ByVal name As String, ByVal route As String) As ActionResult
		Dim response As ServiceResponse = _service.AddQuickAccess(New WorkingSetItemDTO With {
			.Name = name, .Route = route
		})

		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	Function List() As ActionResult
		Dim response = _service.LoadQuickAccess()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' The whole collection maps to one WorkingSetItemCollectionUIO, the same shape that
		' RecentItemsController returns.
		Dim uio = Mapper.Map(Of WorkingSetItemCollectionUIO)(response.Data)
		Return JsonNet(uio)
	End Function

	Function Remove(ByVal routes() As String) As ActionResult
		' The routes array is wrapped in a StringCollection so that several entries are removed in
		' one service call.
		Dim response As ServiceResponse = _service.DeleteQuickAccess(New Sydatra.Services.Collections.StringCollection(routes))

		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

End Class
