' Exposes process management as a session-bound service: creating, loading, updating, listing and
' deleting processes, and editing their node trees. Operations that need a process or entity type
' go through LoadProcessX or LoadEntityType, which turn a missing record into a ServiceException,
' so later steps never see a null. Add and save validate the incoming DTO first, and Convert maps
' core processes back to DTOs. Tree operations hand off to ProcessNodeService, with this class
' adding only the parent check and the process lookup.
Imports Sydatra.Server
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports PDCore = LorroZa.Core
Imports PDServices = LorroZa.Services
Imports PDMessages = LorroZa.Server.My.Resources.Resources

Namespace Services.Processes
	Friend NotInheritable Class ProcessService
		Inherits ServiceHost(Of PDServices.Processes.IProcessService, ProcessService)
		Implements PDServices.Processes.IProcessService

		#Region " IProcessService Implementation "

		<SessionOperation()> _
		Friend Function AddProcess(ByVal src As PDServices.Processes.ProcessDTO) As ServiceResponse(Of Integer?) Implements PDServices.Processes.IProcessService.AddProcess
			Dim et As PDCore.EntityType
			Dim p As PDCore.Processes.Process
			Dim nID As Integer?

			' Validate the object to be saved.
			Validate(src)

			' Add the new process.
			nID = src.EntityTypeID
			' An entity type ID with no stored record is reported as RelatedNotFound, which keeps
			' it distinct from the NotFound error used for a missing process.
			et = LoadEntityType(nID.Value)
			p = New PDCore.Processes.Process(et, src.Name, src.Description)
			p.Persist()

			' Return the ID of the new process.
			Return New ServiceResponse(Of Integer?)(p.Id)
		End Function

		<SessionOperation()> _
		Friend Function DeleteProcess(ByVal procID As Integer) As ServiceResponse Implements PDServices.Processes.IProcessService.DeleteProcess
			Dim p As PDCore.Processes.Process
			Dim lRefs As Long

			' Load the process.
			p = LoadProcessX(procID)

			' Do not delete the process if there are entity references.
			lRefs = p.EntityCount()
			' The reference count is passed as a message argument so the error can report how many
			' entities still use the process, e.g. 3; deletion only continues when the count is
			' zero.
			If (lRefs > 0) Then Throw New ServiceException(ServiceError.RefExists, PDMessages.PROC_HAS_ENTITY_REFS, lRefs)

			' Clear all process/tag and process/expression references from the caches.
			PDCore.Tags.TagReferenceCache.Instance.ClearReferencesFromProcess(p.Id)
			PDCore.Expressions.ExpressionReferenceCache.Instance.ClearReferencesFromProcess(p.Id)

			' Delete the process.
			p.Delete()

			Return ServiceResponse.OK
		End Function

		<SessionOperation()> _
		Friend Function LoadProcess(ByVal procID As Integer) As ServiceResponse(Of PDServices.Processes.ProcessDTO) Implements PDServices.Processes.IProcessService.LoadProcess
			Dim dto As PDServices.Processes.ProcessDTO

			' Convert the process to a DTO.
			dto = Convert(LoadProcessX(procID))
			Return New ServiceResponse(Of PDServices.Processes.ProcessDTO)(dto)
		End Function

		<SessionOperation()> _
		Friend Function SaveProcess(ByVal src As PDServices.Processes.ProcessDTO) As ServiceResponse Implements PDServices.Processes.IProcessService.SaveProcess
			Dim p As PDCore.Processes.Process

			' Validate the object to be saved.
			Validate(src)

			' Update the process.
			p = LoadProcessX(src.ID)
			' Only name, description and active flag are copied, so a save never changes the
			' entity type of an existing process; name and description arrive already trimmed by
			' Validate.
			p.Name = src.Name
			p.Description = src.Description
			p.IsActive = src.IsActive

			Return ServiceResponse.OK
		End Function

		<SessionOperation()> _
		Friend Function ListProcesses(ByVal entTypeID As Integer) As ServiceResponse(Of PDServices.Processes.ProcessCollection) Implements PDServices.Processes.IProcessService.ListProcesses
			Dim dtos As PDServices.Processes.ProcessCollection
			Dim proc As PDCore.Processes.Process

			dtos = New PDServices.Processes.ProcessCollection

			' Only processes returned by ListActive for this entity type are included; no matches
			' yields an empty collection, not an error.
			For Each proc In PDCore.Processes.Process.ListActive(entTypeID)
				dtos.Add(Convert(proc))
			Next

			Return New ServiceResponse(Of PDServices.Processes.ProcessCollection)(dtos)
		End Function

		#End Region

		#Region " Private Methods "

		Private Shared Function Convert(ByVal src As PDCore.Processes.Process) As PDServices.Processes.ProcessDTO
			Dim dto As New PDServices.Processes.ProcessDTO

			dto.ID = src.Id
			' ID and ProcessID are both filled from the same process Id.
			dto.ProcessID = src.Id
			dto.Name = src.Name
			dto.Description = src.Description
			' Entity type name is copied alongside its ID so the DTO can show it without a second
			' lookup.
			dto.EntityTypeID = src.EntityType.Id
			dto.EntityTypeName = src.EntityType.Name
			dto.IsActive = src.IsActive

			Return dto
		End Function

		Private Shared Function LoadEntityType(ByVal id As Integer) As PDCore.EntityType
			Dim et As PDCore.EntityType

			' Load yields Nothing for an unknown id; that case is turned into an exception so
			' callers always receive a loaded object.
			et = PersistableBase(Of PDCore.EntityType, Integer).Load(id)
			If (et Is Nothing) Then Throw New ServiceException(ServiceError.RelatedNotFound, PDMessages.ENT_TYPE_NOT_FOUND)

			Return et
		End Function

		Private Shared Function LoadProcessX(ByVal id As Integer) As PDCore.Processes.Process
			Dim p As PDCore.Processes.Process

			p = PersistableBase(Of PDCore.Processes.Process, Integer).Load(id)
			If (p Is Nothing) Then Throw New ServiceException(ServiceError.NotFound, PDMessages.PROC_NOT_FOUND)

			Return p
		End Function

		''' <summary>
		''' Validate writes the trimmed values back into the DTO, so callers persist the trimmed
		''' text. Length limits apply after trimming: a name of 50 characters padded with spaces
		''' passes, while 51 real characters fail. A description that is null or whitespace only
		''' skips its check and is left unchanged.
		''' </summary>
		Private Shared Sub Validate(ByVal obj As PDServices.Processes.ProcessDTO)

			' Name must be non-null and between 1 and 50 characters in length.
			If String.IsNullOrWhiteSpace(obj.Name) Then
				Throw New ServiceException(ServiceError.InvalidName, PDMessages._NAME_REQUIRED)
			Else
				obj.Name = obj.Name.Trim
				If (obj.Name.Length > 50) Then Throw New ServiceException(ServiceError.InvalidName, PDMessages._NAME_TOO_LONG, 50)
			End If

			' Description must be between 0 and 1000 characters in length.
			If Not String.IsNullOrWhiteSpace(obj.Description) Then
				obj.Description = obj.Description.Trim
				If (obj.Description.Length > 1000) Then Throw New ServiceException(ServiceError.InvalidDescription, PDMessages._DESC_TOO_LONG, 1000)
			End If

		End Sub

		#End Region

		#Region " Tree-Based Method Implementation "

		<SessionOperation()> _
		Friend Function AddProcessNode(ByVal node As PDServices.Processes.ProcessTreeNodeDTO) As ServiceResponse(Of Integer?) Implements PDServices.Processes.IProcessService.AddProcessNode

			' Validate the object to be saved.
			ProcessNodeService.Validate(node)

			' The parent requirement applies only when adding and is checked after
			' ProcessNodeService.Validate, so errors from that validation are reported first.
			If (node.ParentID Is Nothing) Then Throw New ServiceException(ServiceError.InvalidIntegerID, "Parent ID is required.")

			Return New ServiceResponse(Of Integer?)(ProcessNodeService.Add(node))
		End Function

		<SessionOperation()> _
		Friend Function DeleteProcessNode(ByVal node As PDServices.Processes.ProcessTreeNodeDTO) As ServiceResponse Implements PDServices.Processes.IProcessService.DeleteProcessNode

			' Delete the process node.
			ProcessNodeService.Delete(node)
			Return ServiceResponse.OK
		End Function

		<SessionOperation()> _
		Friend Function LoadProcessTree(ByVal procID As Integer) As ServiceResponse(Of PDServices.Processes.ProcessTreeNodeDTO) Implements PDServices.Processes.IProcessService.LoadProcessTree
			Dim dto As PDServices.Processes.ProcessTreeNodeDTO

			' Load the tree representation of the process and return it.
			dto = ProcessNodeService.LoadTree(LoadProcessX(procID))
			Return New ServiceResponse(Of PDServices.Processes.ProcessTreeNodeDTO)(dto)
		End Function

		<SessionOperation()> _
		Friend Function MoveProcessNode(ByVal req As PDServices.Processes.MoveRequest) As ServiceResponse Implements PDServices.Processes.IProcessService.MoveProcessNode

			' Move the process node.
			ProcessNodeService.Move(req)

			Return ServiceResponse.OK
		End Function

		#End Region

	End Class
End Namespace
