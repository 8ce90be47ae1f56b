' Drives an entity create-or-edit dialog against the form service. Generating or loading fetches
' form info, creating or committing sends the document and ACL mapped from InnerTarget, and
' completing sets the dialog title. IsCreateRequired decides the mode, and the mode picks both the
' request fields and the title. A successful write copies the entity ID and name back into
' InnerTarget and publishes a mapped result under the "scriptResponse" output key. Service,
' validation and script errors on writes go into Errors rather than being thrown.
Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Security
Imports LorroZa.Web.Shared.Modules.Rules
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Entities

    Public Class EntityDialogArbiter
		Inherits Arbiter(Of FormInfoDTO, EntityDialogUIO)

		Private _formService As IFormService = New FormServiceClient()

		Public ReadOnly Property EntityTypeId As Integer
			Get
				Return Properties.GetValue(Of Integer)("entityTypeId")
			End Get
		End Property

		Public ReadOnly Property ParentId As Integer?
			Get
				Return Properties.GetValue(Of Integer?)("parentId")
			End Get
		End Property

		Public ReadOnly Property EntityId As Integer?
			Get
				Return Properties.GetValue(Of Integer?)("entityId")
			End Get
		End Property

		Protected Overrides Function OnGenerate() As FormInfoDTO
			' In create mode ID is taken from the entityId property, which may be Nothing.
			If IsCreateRequired() Then ID = EntityId

			Dim response = _formService.GetFormInfo(GetGenerateRequest())
			' Fetch failures throw through RuleViolationManager, unlike the write paths, which
			' only record errors.
			If response.HasError Then RuleViolationManager.Throw(response.Error)

			Return response.Data
		End Function

		''' <summary>
		''' An existing entity, posted back with its ID, loads as in edit mode.
		''' </summary>
		Protected Overrides Function OnLoad() As FormInfoDTO
			Return OnGenerate()
		End Function

		Protected Overrides Sub OnCreate(dto As FormInfoDTO)
			Dim request As New CreateEntityRequest With {.ACL = Mapper.Map(Of ACL_DTO)(InnerTarget.Security.ACL)}
			request.Document = Mapper.Map(Of LorroZa.Services.Canvas.DocumentDTO)(InnerTarget.Document)
			request.EntityTypeID = InnerTarget.EntityTypeId

			Dim response = _formService.CreateEntity(request)
			If response.HasError Then
				Errors.AddError(response.Error)
			Else
				HandleEntityResponse(response.Data)
			End If
		End Sub

		Protected Overrides Sub OnCommit(dto As FormInfoDTO)
			Dim request As New EditEntityRequest With {.ACL = Mapper.Map(Of ACL_DTO)(InnerTarget.Security.ACL)}
			request.Document = Mapper.Map(Of LorroZa.Services.Canvas.DocumentDTO)(InnerTarget.Document)
			' ID must be set here; ID.Value throws when it is Nothing.
			request.EntityID = ID.Value

			Dim response = _formService.EditEntity(request)
			If response.HasError Then
				Errors.AddError(response.Error)
			Else
				HandleEntityResponse(response.Data)
			End If
		End Sub

		Protected Overrides Sub OnComplete()
			Dim target = DirectCast(Me.Target, EntityDialogUIO)

			If Me.IsCreateRequired Then
				Me.Output.DialogTitle = String.Format("Create | {0}", target.EntityTypeName)
			Else
				Me.Output.DialogTitle = String.Format("Edit | {0}", target.EntityName)
			End If
		End Sub

		Private Function GetGenerateRequest() As FormInfoRequest
			Dim request As New FormInfoRequest

			If IsCreateRequired() Then
				request.EntityTypeID = EntityTypeId
				request.ParentID = ParentId
			Else
				request.EntityID = ID
			End If

			Return request
		End Function

		''' <summary>
		''' Validation errors become a single code -1 entry whose "canvas-response" tag holds the
		''' whole response, the tag that FilePropertiesCanvasFeature.OnError searches for.
		''' </summary>
		Private Sub HandleEntityResponse(response As EntityResponse)
			If response.HasValidationErrors Then
				Dim tags As New Dictionary(Of String, Object)
				tags.Add("canvas-response", response)
				Errors.AddError(-1, "Canvas Errors", tags)
			Else
				Me.InnerTarget.EntityId = response.EntityID
				Me.InnerTarget.EntityName = response.EntityName
			End If

			' Output is published even after validation errors, and the names then come from
			' whatever InnerTarget already held.
			Dim entityResponse = Mapper.Map(Of EntityResponseUIO)(response)
			entityResponse.EntityName = Me.InnerTarget.EntityName
			entityResponse.EntityTypeName = Me.InnerTarget.EntityTypeName
			Me.Output.Add("scriptResponse", entityResponse)

			If response.HasScriptErrors Then
				For Each errorMessage In response.ScriptErrors
					Errors.AddError(-1, errorMessage)
				Next
			End If
		End Sub

	End Class

End Namespace
