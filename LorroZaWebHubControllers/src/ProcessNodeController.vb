Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Models
Imports LorroZa.Models.Common
Imports LorroZa.Models.Processes
Imports LorroZa.Models.Processes.ProcessNodes
Imports LorroZa.Core

<IgnoreLicenseCheck, AuthorizeAdministrator>
Public Class ProcessNodeController
	Inherits HubAreaController

#Region "Actions"

	''' <summary>
	''' Creates the node, at the top level when parentId is Nothing. It then reloads the node by the
	''' returned ID to build the tree node sent to the client. ID is nullable, so .Value needs
	''' Create to have set it.
	''' </summary>
	<HttpPost>
	Function [New](ByVal processId As Integer,
				   Optional ByVal parentId As Integer? = Nothing) As ActionResult
		Dim result = ProcessNodeModel.Create(processId, parentId)
		Return JsonNet(New Processes.ProcessTreeNode(ProcessNode.Load(result.ID.Value)))
	End Function

	''' <summary>
	''' isDialog defaults to True and is passed to the editor as its third argument.
	''' </summary>
	<HttpGet>
	Function Properties(ByVal id As Integer, Optional ByVal isDialog As Boolean = True) As ActionResult
		Return View(FeaturedObjectEditor.View, New FeaturedObjectEditor(GetType(ProcessNode), id, isDialog))
	End Function

	<HttpPost, ValidateModelState>
	Function Properties(ByVal model As FeaturedObjectEditor) As ActionResult
		model.Save()
		Return Json(model.FeaturedObject.GetClientResultData())
	End Function

	<HttpPost>
	Function Delete(ByVal id As Integer) As ActionResult

		ProcessNodeModel.Delete(id)
		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	''' <summary>
	''' destinationId may be Nothing. All placement logic for dropType lives in
	''' ProcessNodeModel.Move.
	''' </summary>
	<HttpPost>
	Function Move(ByVal sourceId As Integer,
				  ByVal destinationId As Integer?,
				  ByVal dropType As String) As ActionResult

		ProcessNodeModel.Move(sourceId, destinationId, dropType)

		Return New HttpStatusCodeResult(HttpStatusCode.OK)

	End Function

	''' <summary>
	''' Renders the dialog model built for the given process.
	''' </summary>
	<HttpGet>
	Function StageOnExecuteDialog(ByVal processId As Integer) As ActionResult

		Return View("~/Views/Processes/ProcessNode/Dialogs/StageOnExecuteDialog.vbhtml", New StageOnExecuteDialog(processId))

	End Function

#End Region

End Class
