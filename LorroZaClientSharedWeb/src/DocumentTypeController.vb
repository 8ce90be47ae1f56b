Imports System.Web.Mvc
Imports LorroZa.Services.DocumentTypes
Imports LorroZa.Services.Security
Imports LorroZa.Web
Imports LorroZa.Web.Shared.Modules.DocumentTypes

<AllowAnonymous> _
Public Class DocumentTypeController : Inherits SharedAreaController

    Private _documentTypesService As IDocumentTypeService = New DocumentTypeServiceClient()

    <HttpGet()> _
    Function Load(ByVal id As Integer) As ActionResult
        Dim dtModel As DocumentTypeUIO = Nothing

        Dim response As Sydatra.Services.ServiceResponse(Of DocumentTypeDTO) = _documentTypesService.LoadDocumentType(id)
        If response.HasError Then RuleViolationManager.Throw(response.Error)
        dtModel = AutoMapper.Mapper.Map(Of DocumentTypeUIO)(response.Data)
        Return JsonNet(dtModel)

    End Function

End Class
