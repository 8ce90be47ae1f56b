Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Services.Canvas.Forms


Namespace Services.Canvas.Forms
	''' <summary>
	''' Each operation forwards its request to a form helper (FormEntity, FormFile, FormListData,
	''' FormQuery, FormInfo or DeleteListDataTask) and returns that result, and the class holds no
	''' state of its own. Every operation that creates, edits, deletes or submits first calls
	''' SecurityManager.CheckReadOnly with the same arguments, while the info, query and validate
	''' operations do not.
	''' </summary>
	Friend NotInheritable Class FormService
		Inherits ServiceHost(Of IFormService, FormService)
		Implements IFormService


		<ServiceOperation()>
		Friend Function CreateEntity(req As CreateEntityRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.CreateEntity

			' The check comes before FormEntity.Create, so the create call is reached only after
			' the check returns; keep this order in any new write operation.
			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			Return FormEntity.Create(req)

		End Function

		<ServiceOperation()>
		Friend Function CreateFile(req As CreateFileRequest) As ServiceResponse(Of FileResponse) Implements IFormService.CreateFile

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			Return FormFile.Create(req)

		End Function

		<ServiceOperation()>
		Friend Function CreateListData(req As CreateListDataRequest) As ServiceResponse(Of ListDataResponse) Implements IFormService.CreateListData

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			Return FormListData.Create(req)

		End Function

		<ServiceOperation()>
		Friend Function DeleteListData(req As DeleteListDataRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IFormService.DeleteListData

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			' Unlike the other write operations, deletion runs DeleteListDataTask.Run, which
			' yields a bare TaskDTO, so it is wrapped here in a new ServiceResponse.
			Dim info As Sydatra.Services.Tasks.TaskDTO = DeleteListDataTask.Run(req)
			Return New ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(info)

		End Function

		<ServiceOperation()>
		Friend Function EditEntity(req As EditEntityRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.EditEntity

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			Return FormEntity.Edit(req)

		End Function

		<ServiceOperation()>
		Friend Function EditFile(req As EditFileRequest) As ServiceResponse(Of FileResponse) Implements IFormService.EditFile

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			Return FormFile.Edit(req)

		End Function

		<ServiceOperation()>
		Friend Function EditListData(req As EditListDataRequest) As ServiceResponse(Of ListDataResponse) Implements IFormService.EditListData

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			Return FormListData.Edit(req)

		End Function


		<SessionOperation()>
		Friend Function GetFormInfo(req As FormInfoRequest) As ServiceResponse(Of FormInfoDTO) Implements IFormService.GetFormInfo

			' FormInfo.GetInfo yields a bare FormInfoDTO, so it is wrapped here, whereas the query
			' methods below return the helper's ServiceResponse directly.
			Return New ServiceResponse(Of FormInfoDTO)(FormInfo.GetInfo(req))

		End Function

		<SessionOperation()>
		Friend Function QueryEntities(viewID As Integer, text As String) As ServiceResponse(Of EntityResults) Implements IFormService.QueryEntities

			' viewID and text pass through unchanged, so any filtering or handling of empty text
			' happens in FormQuery.
			Return FormQuery.QueryEntities(viewID, text)

		End Function

		<SessionOperation()>
		Friend Function QueryParents(childTypeID As Integer, text As String) As ServiceResponse(Of EntityResults) Implements IFormService.QueryParents

			' Parents are looked up by the child's type ID rather than by a view ID.
			Return FormQuery.QueryParents(childTypeID, text)

		End Function

		<SessionOperation()>
		Friend Function QueryUsers(viewID As Integer, text As String) As ServiceResponse(Of UserResults) Implements IFormService.QueryUsers

			Return FormQuery.QueryUsers(viewID, text)

		End Function

		<ServiceOperation()>
		Friend Function SubmitForm(req As SubmitFormRequest) As ServiceResponse(Of EntityResponse) Implements IFormService.SubmitForm

			LorroZa.Server.Security.SecurityManager.CheckReadOnly(27, Nothing)
			' Submitting makes the same CheckReadOnly call as create and edit before
			' FormEntity.Submit builds the EntityResponse.
			Return FormEntity.Submit(req)

		End Function

		<ServiceOperation()>
		Friend Function ValidateForm(req As ValidateRequest) As ServiceResponse(Of ValidateResponse) Implements IFormService.ValidateForm

			' Validation has the ServiceOperation attribute like the write operations but makes no
			' CheckReadOnly call.
			Return FormEntity.Validate(req)

		End Function

	End Class


End Namespace
