Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
    Public Class DocumentController
        Inherits CanvasControllerBase

        ''' <summary>
        ''' Separate client from the base class's private one.
        ''' </summary>
        Private _canvasService As ICanvasService = New CanvasServiceClient()

        ''' <summary>
        ''' Serves a document as JSON; rowId defaults to 0 when the query string omits it, and
        ''' entityId may be absent since it is nullable.
        ''' </summary>
        <HttpGet>
        Function Load(entityId? As Integer, documentId As Guid, Optional rowId As Integer = 0) As ActionResult
            Dim req As New DocumentRequest() With {
                .DocumentID = documentId,
                .EntityID = entityId,
                .RowID = rowId
            }

            Dim resp = _canvasService.LoadActualDocument(req)
            Dim doc As Document
            If resp.HasError Then RuleViolationManager.Throw(resp.Error)
            doc = Mapper.Map(Of Document)(resp.Data)
            ' The requested entityId, possibly Nothing, is stored on the mapped document's
            ' attributes so the JSON carries it back.
            doc.Attributes.SetValue("entityId", entityId)

            Return JsonNet(doc)
        End Function
    End Class
End Namespace
