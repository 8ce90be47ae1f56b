' Loads and saves a file's form information through an IFormService client. OnLoad fetches a
' FormInfoDTO for the current ID. OnCommit maps the dialog's document into an edit request and
' reports the service's outcome through Errors. FilePropertiesDialogUIO holds the state that the
' arbiter and the file features share.
Imports AutoMapper
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.Hub.Entities

Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.Canvas
Namespace Files

	Public Class FilePropertiesDialogArbiter
		Inherits Arbiter(Of FormInfoDTO, FilePropertiesDialogUIO)

		Dim _formService As IFormService

		Sub New()
			_formService = New FormServiceClient()
		End Sub

		Protected Overrides Function OnLoad() As FormInfoDTO
			' The request is keyed by ID as it stands, and a service error goes to
			' RuleViolationManager.Throw instead of being returned.
			Dim response = _formService.GetFormInfo(New FormInfoRequest() With {
				.EntityID = ID
			})

			If response.HasError Then
				RuleViolationManager.Throw(response.Error)
			End If
			Return response.Data
		End Function

		Protected Overrides Sub OnCommit(dto As FormInfoDTO)

			' ID.Value needs ID to be set, or the nullable raises InvalidOperationException; the
			' document is mapped with AutoMapper into the service's DocumentDTO.
			Dim response = _formService.EditFile(New EditFileRequest() With {
					.Document = Mapper.Map(Of LorroZa.Services.Canvas.DocumentDTO)(InnerTarget.Document),
					.FileID = ID.Value
					})

			' Unlike OnLoad, a service error here is recorded through Errors.AddError.
			If response.HasError Then
				Errors.AddError(response.Error)
			Else

				' Validation errors become one error with code -1 whose data carries the whole
				' response under "canvas-response"; the entity ID and name are then left
				' unchanged.
				If response.Data.HasValidationErrors Then
					Dim data As New Generic.Dictionary(Of String, Object)
					data.Add("canvas-response", response.Data)
					Errors.AddError(-1, "Canvas Errors", data)
				Else
					InnerTarget.EntityID = response.Data.FileID
					InnerTarget.EntityName = response.Data.FileName
				End If

				' Script errors are checked even after validation errors, each becoming its own -1
				' error, so one commit can report both kinds.
				If response.Data.HasScriptErrors Then
					For Each Err As String In response.Data.ScriptErrors
						Errors.AddError(-1, Err)
					Next
				End If
			End If
		End Sub

	End Class

	Public Class FilePropertiesDialogUIO

		Public Property Document As Web.UI.Canvas.Document

		Public Property EntityID As Integer?

		Public Property EntityName As String

		Public Property EntityTypeID As Integer

		Public Property EntityTypeName As String

		Public Property Properties As EntityPropertiesUIO

		Public Property Security As [Shared].Modules.Security.SecurityUIO

	End Class

End Namespace
