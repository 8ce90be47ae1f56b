' Wraps a remote canvas service for the web UI. Each shared method creates its own client, makes
' one service call, and passes any reported error to RuleViolationManager.Throw before reading
' Data. AutoMapper converts between service DTOs and local types.
Imports CanvasServices = LorroZa.Services.Canvas
Imports AutoMapper


Public Class CanvasUIService
   Public Shared Function LoadDocument(ByVal id As Guid) As Document
		Dim lService As CanvasServices.ICanvasService = New CanvasServices.CanvasServiceClient

     Dim lResponse As Sydatra.Services.ServiceResponse(Of CanvasServices.DesignerDTO) = lService.LoadDesignDocument(id)

		' The error check comes before Data is read, so a failed call never reaches the mapping.
		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

		' Only the nested Document of the designer DTO is mapped, not the whole response payload.
		Return Mapper.Map(Of Document)(lResponse.Data.Document)

   End Function
	Public Shared Function SaveDocument(ByVal document As Document) As SaveResponse
		Dim lService As CanvasServices.ICanvasService = New CanvasServices.CanvasServiceClient

		' The local document is mapped to a DocumentDTO before sending, and the service's
		' SaveResponse is mapped back to the local SaveResponse.
		Dim lResponse As Sydatra.Services.ServiceResponse(Of CanvasServices.SaveResponse) = lService.SaveDesignDocument(Mapper.Map(Of CanvasServices.DocumentDTO)(document))

     If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

		Return Mapper.Map(Of SaveResponse)(lResponse.Data)


   End Function
   Public Shared Sub CommitDocument(ByVal id As Guid)

		Dim lService As CanvasServices.ICanvasService = New CanvasServices.CanvasServiceClient

		' The response carries no data, so the error check is the only step.
		Dim lResponse As Sydatra.Services.ServiceResponse = lService.CommitDesignDocument(id)

		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

	End Sub
	Public Shared Sub RevertDocument(ByVal id As Guid)

		Dim lService As CanvasServices.ICanvasService = New CanvasServices.CanvasServiceClient

		Dim lResponse As Sydatra.Services.ServiceResponse = lService.RevertDesignDocument(id)

		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

	End Sub
	''' <summary>
	''' Guid.Parse throws FormatException when id is not a valid GUID string, and an omitted
	''' entityId is sent as a null EntityID.
	''' </summary>
	Public Shared Function GetDocument(ByVal id As String, Optional ByVal entityId? As Integer = Nothing) As Document

		Dim documentRequest As New CanvasServices.DocumentRequest With {
				.DocumentID = Guid.Parse(id),
				.EntityID = entityId
			}


		Dim lService As CanvasServices.ICanvasService = New CanvasServices.CanvasServiceClient

		Dim lResponse As Sydatra.Services.ServiceResponse(Of CanvasServices.DocumentDTO) = lService.LoadActualDocument(documentRequest)

		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)


		' Data is already a DocumentDTO here and is mapped directly.
		Return Mapper.Map(Of Document)(lResponse.Data)
	End Function
End Class
