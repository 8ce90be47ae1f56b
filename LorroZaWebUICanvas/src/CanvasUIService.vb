Imports mscorlib = LorroZa.Services.Canvas
Imports AutoMapper


Public Class CanvasUIService
   Public Shared Function LoadDocument(ByVal id As Guid) As Document
		Dim lService As mscorlib.ICanvasService = New mscorlib.CanvasServiceClient

     Dim lResponse As Sydatra.Services.ServiceResponse(Of mscorlib.DesignerDTO) = lService.LoadDesignDocument(id)

		' Service errors are raised as rule violations before the response data is mapped.
		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

		Return Mapper.Map(Of Document)(lResponse.Data.Document)

   End Function
	Public Shared Function SaveDocument(ByVal document As Document) As SaveResponse
		Dim lService As mscorlib.ICanvasService = New mscorlib.CanvasServiceClient

		' The document goes to the service as a DTO, and the reply is mapped back to the local
		' SaveResponse type.
		Dim lResponse As Sydatra.Services.ServiceResponse(Of mscorlib.SaveResponse) = lService.SaveDesignDocument(Mapper.Map(Of mscorlib.DocumentDTO)(document))

     If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

		Return Mapper.Map(Of SaveResponse)(lResponse.Data)


   End Function
   Public Shared Sub CommitDocument(ByVal id As Guid)

		Dim lService As mscorlib.ICanvasService = New mscorlib.CanvasServiceClient

		' Commit and revert return no data, so only the error flag is checked.
		Dim lResponse As Sydatra.Services.ServiceResponse = lService.CommitDesignDocument(id)

		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

	End Sub
	Public Shared Sub RevertDocument(ByVal id As Guid)

		Dim lService As mscorlib.ICanvasService = New mscorlib.CanvasServiceClient

		Dim lResponse As Sydatra.Services.ServiceResponse = lService.RevertDesignDocument(id)

		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)

	End Sub
	''' <summary>
	''' id must be GUID text; Guid.Parse throws before any service call otherwise. A missing
	''' entityId is sent as Nothing.
	''' </summary>
	Public Shared Function GetDocument(ByVal id As String, Optional ByVal entityId? As Integer = Nothing) As Document

		Dim documentRequest As New mscorlib.DocumentRequest With {
				.DocumentID = Guid.Parse(id),
				.EntityID = entityId
			}


		Dim lService As mscorlib.ICanvasService = New mscorlib.CanvasServiceClient

		Dim lResponse As Sydatra.Services.ServiceResponse(Of mscorlib.DocumentDTO) = lService.LoadActualDocument(documentRequest)

		If lResponse.HasError Then RuleViolationManager.Throw(lResponse.Error)


		Return Mapper.Map(Of Document)(lResponse.Data)
	End Function
End Class
