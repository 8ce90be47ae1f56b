Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Extensions
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Framework
Imports LorroZa.Services.Rules
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Shared.Modules.Drive
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.Shared.Modules.Rules
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
    ''' <summary>
    ''' Base for the canvas controllers: it fixes their route root and gives them GetDocument, which
    ''' reloads a document through the canvas service after a form or list change.
    ''' </summary>
    Public Class CanvasControllerBase
        Inherits HubAreaController

        ''' <summary>
        ''' Private, so derived controllers cannot reach this client and create their own.
        ''' </summary>
        Private _canvasService As ICanvasService = New CanvasServiceClient()

        Public Overrides ReadOnly Property RouteRoot As String
            Get
                Return "~/Hub/Canvas"
            End Get
        End Property

        ''' <summary>
        ''' Short form for a plain load with no event name and an empty context.
        ''' </summary>
        Protected Function GetDocument(documentId As String, entityId As Integer) As Document
            Return GetDocument(documentId, entityId, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' documentId is a GUID string; Guid.Parse throws on a null or malformed value before the
        ''' service is called.
        ''' </summary>
        Protected Function GetDocument(documentId As String, entityId As Integer, eventName As String, context As Dictionary(Of String, Object)) As Document
            ' A null context becomes an empty dictionary, so ContextValueCollection always gets a
            ' real dictionary.
            If context Is Nothing Then
                context = New Dictionary(Of String, Object)
            End If

            Dim req As New DocumentRequest() With {
                .DocumentID = Guid.Parse(documentId),
                .EntityID = entityId,
                .Context = New ContextValueCollection(context),
                .EventName = eventName
            }

            Dim resp = _canvasService.LoadActualDocument(req)
            ' Service errors go to RuleViolationManager.Throw before anything of the response is
            ' mapped.
            If resp.HasError Then RuleViolationManager.Throw(resp.Error)

            Return Mapper.Map(Of Document)(resp.Data)
        End Function

    End Class

    Public Class DocumentRequestArgs
        Public Property Context As New Dictionary(Of String, Object)
        Public Property DocumentId As Guid
        Public Property EntityId As Integer
        Public Property EventName As String
    End Class
End Namespace
