Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Services.Canvas.Forms

Namespace Canvas
    ''' <summary>
    ''' Search endpoints behind lookup fields; unlike the other canvas controllers it derives from
    ''' HubAreaController directly and so has no GetDocument.
    ''' </summary>
    Public Class FormFieldController
        Inherits HubAreaController

        Private _formService As IFormService = New FormServiceClient()

        ''' <summary>
        ''' Finds users matching searchTerm within the view given by viewId; the service data goes
        ''' to JSON without any mapping.
        ''' </summary>
        <HttpGet>
        Function UserFieldQuery(viewId As Integer, searchTerm As String) As ActionResult
            Dim serviceResp = _formService.QueryUsers(viewId, searchTerm)
            If serviceResp.HasError Then RuleViolationManager.Throw(serviceResp.Error)
            Dim resp = serviceResp.Data

            Return JsonNet(resp)
        End Function

        ''' <summary>
        ''' Same pattern for entities of the view.
        ''' </summary>
        <HttpGet>
        Function EntityFieldQuery(viewId As Integer, searchTerm As String) As ActionResult
            Dim serviceResp = _formService.QueryEntities(viewId, searchTerm)
            If serviceResp.HasError Then RuleViolationManager.Throw(serviceResp.Error)
            Dim resp = serviceResp.Data

            Return JsonNet(resp)
        End Function

        ''' <summary>
        ''' Queries parents by childTypeId rather than by a view, again returning the service data
        ''' unmapped.
        ''' </summary>
        <HttpGet>
        Function EntityParentFieldQuery(childTypeId As Integer, searchTerm As String) As ActionResult
            Dim serviceResp = _formService.QueryParents(childTypeId, searchTerm)
            If serviceResp.HasError Then RuleViolationManager.Throw(serviceResp.Error)
            Dim resp = serviceResp.Data

            Return JsonNet(resp)
        End Function
    End Class
End Namespace
