Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
    Public Class ElementController
        Inherits CanvasControllerBase

        Private _elementService As IElementService = New ElementServiceClient()

        ''' <summary>
        ''' Returns one element's cached data, mapped to an Element and sent as JSON.
        ''' </summary>
        <HttpPost()>
        Function GetCachedData(args As GetCachedDataArgs) As ActionResult
            ' Defaults used when the posted args omit them: no refresh and an empty value set.
            Dim refresh = False
            Dim values As New Dictionary(Of String, Object)
            Dim cachedElement As Element

            ' refresh is nullable; only a supplied value overrides False, e.g. a post without
            ' refresh sends Refresh = False.
            If (args.refresh IsNot Nothing) Then
                refresh = args.refresh.Value
            End If

            ' Keeping values non-null means ContextValueCollection is always built from a real
            ' dictionary.
            If (args.values IsNot Nothing) Then
                values = args.values
            End If

            Dim req As New ElementRequest() With {
                .EntityID = args.entityId,
                .DocumentID = args.documentId,
                .ElementID = args.elementId,
                .Refresh = refresh,
                .Values = New ContextValueCollection(values)
            }
            Dim resp = _elementService.GetCachedData(req)

            If resp.HasError Then RuleViolationManager.Throw(resp.Error)
            cachedElement = Mapper.Map(Of Element)(resp.Data)

            Return JsonNet(cachedElement)
        End Function
    End Class
End Namespace
