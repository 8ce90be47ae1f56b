' Backs the document type management screen. Index asks the file service for its entity type ID
' and returns it together with the "DocTypes" view state ID, and DeleteDocumentType forwards a
' deletion to the document type service. Both actions hand any service error to
' RuleViolationManager.Throw before building a reply.
Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services.Files

Public Class DocumentTypesController
    Inherits ManageAreaController

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _documentTypeService As Services.DocumentTypes.IDocumentTypeService

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        _documentTypeService = New Services.DocumentTypes.DocumentTypeServiceClient
    End Sub

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    Public Function Index() As ActionResult
        ' A fresh FileServiceClient is created on each call rather than kept in a field like the
        ' document type client.
        Dim entityTypeResponse = New FileServiceClient().GetEntityTypeID

        If entityTypeResponse.HasError Then RuleViolationManager.Throw(entityTypeResponse.Error)

        ' Data is nullable, and reading Value needs the service to have returned an ID once no
        ' error was reported.
        Return JsonNetResult.GetResult(New With {Key .entityTypeId = entityTypeResponse.Data.Value, Key .viewStateId = QueryUtility.GetViewStateId("DocTypes")})
    End Function

    <HttpDelete()> _
    Public Function DeleteDocumentType(ByVal documentTypeId As Integer) As ActionResult
        Dim response = _documentTypeService.DeleteDocumentType(documentTypeId)

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

End Class
