' Provides session-bound operations to load, save and list process stages, converting ProcessStage
' domain objects into ProcessStageDTO records. Lookups go through helpers that throw a
' ServiceException with an error code when an id matches nothing, so the operations never work on
' a missing object. Saving first normalizes and checks the incoming DTO in place, then copies its
' fields onto the loaded stage.
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Processes
Imports LorroZa.Services.Processes

Namespace Services.Processes

	Friend NotInheritable Class ProcessStageService
		Inherits ServiceHost(Of IProcessStageService, ProcessStageService)
		Implements IProcessStageService

#Region " Implementation "

		<SessionOperation>
		Friend Function LoadStage(stageID As Integer) As ServiceResponse(Of ProcessStageDTO) Implements IProcessStageService.LoadStage
			Dim obj = Convert(LoadProcessStage(stageID))
			Return New ServiceResponse(Of ProcessStageDTO)(obj)
		End Function

		<SessionOperation>
		Friend Function SaveStage(src As ProcessStageDTO) As ServiceResponse Implements IProcessStageService.SaveStage

			Validate(src)

			Dim obj = LoadProcessStage(src.ID)
			' If SetCustomId returns False, the exception is raised before Icon, Name and
			' Description are assigned, so none of them change.
			If Not obj.SetCustomId(src.CustomID, True) Then Throw New ServiceException(
      IProcessStageService.Error.InvalidCustomID, My.Resources._CUSTOM_ID_NOT_UNIQUE)
			' Validate has already run, so a blank icon arrives here as "GEAR.PNG".
			obj.Icon = src.Icon
			obj.Name = src.Name
			obj.Description = src.Description

			Return ServiceResponse.OK

		End Function

		<SessionOperation>
		Friend Function ListStages(
		 keyID As Integer) As ServiceResponse(Of ProcessStageCollection) Implements IProcessStageService.ListStages
			Dim key = LoadProcessKey(keyID)
			Dim list As New ProcessStageCollection
			' The DTOs are added in the order the key's ListStages returns the stages.
			For Each obj In key.ListStages()
				list.Add(Convert(obj))
			Next
			Return New ServiceResponse(Of ProcessStageCollection)(list)
		End Function

#End Region

#Region " Private "

		Private Shared Function Convert(src As ProcessStage) As ProcessStageDTO
			Dim dto As New ProcessStageDTO
			dto.ID = src.Id
			' Parent, Process and Process.EntityType are read without a null check, so each must
			' be set on the stage.
			dto.ParentID = src.Parent.Id
			dto.ProcessID = src.Process.Id
			dto.EntityTypeID = src.Process.EntityType.Id
			dto.CustomID = src.CustomId
			dto.Icon = src.Icon
			dto.Name = src.Name
			dto.Description = src.Description
			Return dto
		End Function

		Private Shared Function LoadProcessKey(id As Integer) As ProcessKey
			Dim obj = ProcessKey.Load(id)
			If obj Is Nothing Then Throw New ServiceException(IProcessStageService.Error.KeyNotFound, My.Resources.PROC_KEY_NOT_FOUND)
			Return obj
		End Function

		Private Shared Function LoadProcessStage(id As Integer) As ProcessStage
			Dim obj = ProcessStage.Load(id)
			If obj Is Nothing Then Throw New ServiceException(IProcessStageService.Error.StageNotFound, "Process Stage not found.")
			Return obj
		End Function

		Private Shared Sub Validate(obj As ProcessStageDTO)

			If String.IsNullOrWhiteSpace(obj.Name) Then Throw New ServiceException(IProcessStageService.Error.InvalidName, My.Resources._NAME_REQUIRED)
			' The length limit applies after trimming, so "  Intake  " counts as 6 characters.
			obj.Name = obj.Name.Trim()
			If obj.Name.Length > 50 Then Throw New ServiceException(IProcessStageService.Error.InvalidName, My.Resources._NAME_TOO_LONG, 50)

			If String.IsNullOrWhiteSpace(obj.Icon) Then obj.Icon = "GEAR.PNG"

			' A whitespace-only description is neither trimmed nor cleared, and it skips the
			' 1000-character check.
			If Not String.IsNullOrWhiteSpace(obj.Description) Then
				obj.Description = obj.Description.Trim()
				If obj.Description.Length > 1000 Then Throw New ServiceException(IProcessStageService.Error.InvalidDescription, My.Resources._DESC_TOO_LONG, 1000)
			End If

			' The custom ID is trimmed first, then its length is checked, then the pattern match,
			' so an overlong ID is reported as too long before any pattern message.
			If Not String.IsNullOrWhiteSpace(obj.CustomID) Then
				obj.CustomID = obj.CustomID.Trim()
				If obj.CustomID.Length > 50 Then Throw New ServiceException(IProcessStageService.Error.InvalidCustomID, My.Resources._CUSTOM_ID_TOO_LONG, 50)
				If Not Sydatra.Core.Internals.Pattern.CustomID.IsMatch(obj.CustomID) Then Throw New ServiceException(IProcessStageService.Error.InvalidCustomID, Sydatra.Core.Internals.Pattern.CustomID.GetMessage("Custom ID"))
			End If

		End Sub

#End Region

	End Class

End Namespace
