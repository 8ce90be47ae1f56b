Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Models
Imports LorroZa.Models.Security
Imports Sydatra.Core.Internals

<IgnoreLicenseCheck>
Public Class SecurityController
	Inherits HubAreaController

#Region "Actions"

	''' <summary>
	''' Opens the advanced ACL dialog for id, passing hasChanges through to the model.
	''' </summary>
	<AuthorizeAdministrator, HttpGet>
	Function AclAdvancedDialog(ByVal id As Integer, ByVal hasChanges As Boolean) As ActionResult
		Return View("~/Views/Security/Dialogs/AclAdvancedDialog.vbhtml", New AclAdvancedDialog(id, hasChanges))
	End Function

	''' <summary>
	''' Model state is validated before Save, and the response is 200 with no body.
	''' </summary>
	<AuthorizeAdministrator, HttpPost, ValidateModelState>
	Function AclAdvancedDialog(ByVal model As AclAdvancedDialog) As ActionResult
		model.Save()
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

#End Region

End Class
