' Moves, adds and deletes nodes of the process tree through IProcessService. Each action maps its
' input to a service request and hands any error to RuleViolationManager. Add is the only action
' that returns data: it echoes the node back with its identifiers filled in.
Imports System.Web.Mvc
Imports LorroZa.Services.Processes
Imports LorroZa.Web.Shared.Modules.Process
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization

Public Class ProcessNodeController
	Inherits ManageAreaController

	Private _processService As IProcessService = New ProcessServiceClient()

	<HttpPost>
	Function Move(ByVal srcId As Integer, ByVal dstId As Integer, ByVal dropType As DropType) As ActionResult
		' srcId and dstId become SourceID and TargetID, and dropType is passed through as given.
		Dim moveReq = New MoveRequest With {
			.DropType = dropType, .SourceID = srcId, .TargetID = dstId
		}

		Dim response = _processService.MoveProcessNode(moveReq)
		If (response.HasError) Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
	End Function

	<HttpPut>
	Function Add(ByVal node As ProcessTreeNodeUIO) As ActionResult
		Dim dto = Mapper.Map(Of ProcessTreeNodeDTO)(node)
		Dim response = _processService.AddProcessNode(dto)
		If (response.HasError) Then
			RuleViolationManager.Throw(response.Error)
		End If

		' fixup dto with id returned
		dto.ID = Guid.NewGuid()
		' ObjectID comes from response.Data.Value, the value the service returns for the added
		' node. ID is set just above to a new Guid made here, not to one from the service.
		dto.ObjectID = response.Data.Value
		Return JsonNetResult.GetResult(Mapper.Map(Of ProcessTreeNodeUIO)(dto))
	End Function

	<HttpDelete>
	Function Delete(ByVal node As ProcessTreeNodeUIO) As ActionResult
		Dim dto = Mapper.Map(Of ProcessTreeNodeDTO)(node)
		Dim response = _processService.DeleteProcessNode(dto)
		If (response.HasError) Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
	End Function

End Class
