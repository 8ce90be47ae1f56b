Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Models
Imports LorroZa.Web
Imports LorroZa.Models.Views

''' <summary>
''' Each dialog pair works the same way: the GET action builds its model from ActiveViewState,
''' supplied by ViewControllerBase, and the POST action saves the bound model and returns 200.
''' </summary>
<IgnoreLicenseCheck, AuthorizeAdministrator>
Public Class ViewBoundsController
	Inherits ViewControllerBase

	<HttpGet>
	Function ColumnsDialog() As ActionResult

		Return View("~/Views/View/Dialogs/ViewBoundsColumnsDialog.vbhtml", New ViewBoundsColumnsDialog(ActiveViewState))

	End Function

	''' <summary>
	''' Saving the columns model ends with a bare 200 response.
	''' </summary>
	<HttpPost>
	Function ColumnsDialog(ByVal model As ViewBoundsColumnsDialog) As ActionResult

		model.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	''' <summary>
	''' The filters dialog is built from the same ActiveViewState as the columns dialog.
	''' </summary>
	<HttpGet>
	Function FiltersDialog() As ActionResult

		Return View("~/Views/View/Dialogs/ViewBoundsFiltersDialog.vbhtml", New ViewBoundsFiltersDialog(ActiveViewState))

	End Function

	<HttpPost>
	Function FiltersDialog(ByVal model As ViewBoundsFiltersDialog) As ActionResult

		model.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	''' <summary>
	''' The searchables dialog follows the same GET/POST pattern as the columns and filters dialogs.
	''' </summary>
	<HttpGet>
	Function SearchablesDialog() As ActionResult

		Return View("~/Views/View/Dialogs/ViewBoundsSearchablesDialog.vbhtml", New ViewBoundsSearchablesDialog(ActiveViewState))

	End Function

	<HttpPost>
	Function SearchablesDialog(ByVal model As ViewBoundsSearchablesDialog) As ActionResult

		model.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

End Class
