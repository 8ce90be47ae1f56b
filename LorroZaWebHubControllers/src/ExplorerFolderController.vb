Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Core.Explorer
Imports LorroZa.Models
Imports LorroZa.Models.Common
Imports LorroZa.Models.ExplorerModel
Imports LorroZa.Models.ExplorerModel.Folders
Imports LorroZa.Core
Imports Sydatra.Core.Internals

''' <summary>
''' Only the two Properties actions carry AuthorizeAdministrator; the rest rely on the class and
''' base filters.
''' </summary>
<IgnoreLicenseCheck>
Public Class ExplorerFolderController
	Inherits HubAreaController

#Region "Actions"

	<HttpPost>
	Function Delete(ByVal id As Integer) As ActionResult
		FolderModel.Delete(id)
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpGet>
	Function [New](ByVal parentFolderId As Integer) As ActionResult
		Return View("~/Views/ExplorerModel/Folder/Dialogs/FolderCreateDialog/FolderCreateDialog.vbhtml", _
					New FolderCreateDialog(parentFolderId))
	End Function

	''' <summary>
	''' formTypeId may be numeric or a string that FormType.Load accepts. "12" parses to 12; other
	''' text is looked up and its Id is used; an unmatched string leaves typeId as Nothing. The
	''' folder is saved only when CheckForPrequisites returns Nothing.
	''' </summary>
	<HttpPost, ValidateModelState>
	Function [New](ByVal parentFolderId As Integer, formTypeId As String) As ActionResult
		Dim typeInt As Integer
		Dim typeId As Integer? = Nothing

		If Integer.TryParse(formTypeId, typeInt) Then
			typeId = typeInt
		Else
			Dim reverseTypeId As FormType = Nothing
			reverseTypeId = FormType.Load(formTypeId)
			If reverseTypeId IsNot Nothing Then
				typeId = reverseTypeId.Id
			End If
		End If

		Dim checkPrequisite As ActionResult = CheckForPrequisites(parentFolderId, typeId)
		If checkPrequisite Is Nothing Then
			checkPrequisite = JsonNet(FolderCreateDialog.Save(parentFolderId, typeId))
		End If

		Return checkPrequisite
	End Function

	''' <summary>
	''' The client reaches this through the controller/action data that CheckForPrequisites returns.
	''' </summary>
	<HttpGet>
	Function NewWithPrequisites(ByVal parentFolderId As Integer, folderTypeId As Integer) As ActionResult
		Return View("~/Views/ExplorerModel/Folder/Dialogs/FolderCreateDialog/FolderCreateDialogDesignableList.vbhtml", _
					New FolderCreateDialogDesignableList(parentFolderId))
	End Function

	''' <summary>
	''' The bound model saves itself, and its result goes back as JSON.
	''' </summary>
	<HttpPost>
	Function NewWithPrequisites(ByVal model As FolderCreateDialogDesignableList) As ActionResult
		Return JsonNet(model.Save())
	End Function

	<IgnoreLicenseCheck, AuthorizeAdministrator, HttpGet>
	Function Properties(ByVal id As Integer) As ActionResult
		Return View(FeaturedObjectEditor.View, New FeaturedObjectEditor(GetType(ExplorerFolder), id, False))
	End Function

	<AuthorizeAdministrator, HttpPost, ValidateModelState>
	Function Properties(ByVal model As FeaturedObjectEditor) As ActionResult
		model.Save()
		Return Json(model.FeaturedObject.GetClientResultData())
	End Function

	''' <summary>
	''' dropType picks where source goes: "over" makes it a child of destination, "before" takes
	''' destination's index in its parent, and "after" takes the slot following destination. Any
	''' other value moves nothing but still returns 200.
	''' </summary>
	Function Move(ByVal sourceId As Integer, ByVal destinationId As Integer, ByVal dropType As String) As ActionResult

		Dim source As ExplorerFolder = Nothing
		Dim destination As ExplorerFolder = Nothing

		source = ExplorerFolder.Load(sourceId)
		destination = ExplorerFolder.Load(destinationId)
		Select Case dropType

			Case "over"

				source.MoveTo(destination)

			Case "before"

				source.MoveTo(destination.Parent, destination.Parent.Children.IndexOf(destination))

			Case "after"

				' This allows for source leaving its own slot. With children [S, A, B] and S
				' dropped after A, S's index 0 is below A's 1, so the target index is 1 rather
				' than 2, giving [A, S, B].
				If source.Parent.Id = destination.Parent.Id AndAlso destination.Parent.Children.IndexOf(source) < destination.Parent.Children.IndexOf(destination) Then
					source.MoveTo(destination.Parent, destination.Parent.Children.IndexOf(destination))
				Else
					source.MoveTo(destination.Parent, destination.Parent.Children.IndexOf(destination) + 1)
				End If

		End Select

		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

#End Region

#Region "Methods"

	''' <summary>
	''' Returns Nothing unless the form type is a ListDataForm; a typeId of Nothing skips the check.
	''' For a ListDataForm it clears the response, sets 202 Accepted and returns JSON naming the
	''' controller, action and arguments, so the client can open NewWithPrequisites instead of
	''' saving.
	''' </summary>
	Private Function CheckForPrequisites(ByVal parentFolderId As Integer, Optional ByVal formTypeId As Integer? = Nothing) As ActionResult

		Dim check As JsonResult = Nothing
		If formTypeId IsNot Nothing AndAlso FormType.Load(formTypeId.Value).IsFormType(Of ListDataForm) Then

			ControllerContext.HttpContext.Response.Clear()
			ControllerContext.HttpContext.Response.StatusCode = HttpStatusCode.Accepted

			Return Json(New With {
					   .controller = "ExplorerFolder",
					   .action = "NewWithPrequisites",
					   .parentFolderId = parentFolderId,
					   .folderTypeId = formTypeId
			})

		End If

		Return check
	End Function

#End Region

End Class
