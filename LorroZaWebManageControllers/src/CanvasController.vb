' Serves the manage area's canvas designer over HTTP. Document actions pass the document id or
' body straight to CanvasUIService and answer with a 200 status or JSON. Element actions map view
' elements to service DTOs with AutoMapper, call the element service, route any service error to
' RuleViolationManager, and map the returned data back for the JSON reply. Both service clients
' live in fields and are created with each controller instance.
Imports System.Net
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Models
Imports LorroZa.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.Manage.Modules
Namespace Canvas
Public Class CanvasController
	Inherits ManageAreaController
#Region "Fields"
	Private _canvasService As ICanvasService = New CanvasServiceClient()
	Private _elementService As IElementService = New ElementServiceClient()
#End Region
#Region "Methods"

#Region "Document"
	<HttpPost>
	Public Function CommitDocument(documentId As Guid) As ActionResult
		CanvasUIService.CommitDocument(documentId)
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpGet>
	Public Function LoadDocument(documentId As Guid) As ActionResult
		Dim result = CanvasUIService.LoadDocument(documentId)
		Return JsonNet(result)
	End Function

	<HttpPost>
	Public Function RevertDocument(documentId As Guid) As ActionResult
		CanvasUIService.RevertDocument(documentId)
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpPost>
	Public Function SaveDocument(document As Document) As ActionResult
		Return JsonNet(CanvasUIService.SaveDocument(document))
	End Function
#End Region

#Region "Element"
	<HttpGet>
	Public Function LoadToolBox() As ActionResult
		Return JsonNet(ToolBox.Items)
	End Function

	<HttpPost>
	Public Function InitDesignElements(elements As List(Of Element)) As ActionResult
		' Wrapping the list in a Document lets the existing Document-to-DocumentDTO mapping
		' convert the elements.
		Dim dto As Document = New Document() With {
						.Elements = elements
				}

		Dim dtoResult = Mapper.Map(Of DocumentDTO)(dto)

		Dim result = _elementService.InitDesignElements(New ElementCollection(dtoResult.Elements))
		' A service error is handed to RuleViolationManager before result.Data is read.
		If result.HasError Then RuleViolationManager.Throw(result.Error)

		dtoResult.Elements = result.Data.ToList()

		dto = Mapper.Map(Of Document)(dtoResult)

		' ComponentID is blanked on every returned element, so the client receives elements
		' without it.
		For Each el In dto.[Elements]
			el.ComponentID = Nothing
		Next

		Return JsonNetResult.GetResult(dto.Elements)
	End Function

	<HttpPost>
	Public Function ValidateElement(element As Element) As ActionResult
		Dim dto = Mapper.Map(Of ElementDTO)(element)

		Dim result = _elementService.ValidateElement(dto)

		If result.HasError Then
			RuleViolationManager.Throw(result.Error)
		End If

		Dim output = Mapper.Map(Of Element)(result.Data)
		Return JsonNetResult.GetResult(output)
	End Function
#End Region

	<HttpGet>
	Public Function FormFieldSelection() As ActionResult
		' Returns the view-state id for the FormFieldSelection key, wrapped as an ID property.
		Return JsonNetResult.GetResult(New With {.ID = QueryUtility.GetViewStateId("FormFieldSelection")})
	End Function
#End Region
End Class
End Namespace
