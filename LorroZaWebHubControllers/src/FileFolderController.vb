Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.DocumentTypes
Imports LorroZa.Web.Shared.Modules.DocumentTypes

Public Class FileFolderController
    Inherits HubAreaController

    Private _documentTypeService As IDocumentTypeService = New DocumentTypeServiceClient

    ''' <summary>
    ''' The document type service supplies the default document type for the given entity and
    ''' folder. It is mapped to DocumentTypeUIO and returned as JSON, and a service error is raised
    ''' through RuleViolationManager.
    ''' </summary>
    Function FileUploadDialog(entityId As Integer, folderId As Integer) As ActionResult
        Dim response = _documentTypeService.LoadDefault(entityId, folderId)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return JsonNetResult.GetResult(Mapper.Map(Of DocumentTypeUIO)(response.Data))
    End Function

End Class
