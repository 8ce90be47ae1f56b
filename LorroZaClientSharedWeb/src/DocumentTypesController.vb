Imports System.Web.Mvc
Imports LorroZa.Services.DocumentTypes
Imports LorroZa.Services.Security
Imports LorroZa.Web
Imports LorroZa.Web.Shared.Modules.DocumentTypes

<AllowAnonymous()>
Public Class DocumentTypesController : Inherits SharedAreaController

    Private _documentTypesService As IDocumentTypeService = New DocumentTypeServiceClient()

    <HttpPost>
    Function Load(ByVal ids As Integer()) As ActionResult
        Dim dtModels As New List(Of DocumentTypeUIO)
        Dim response As Sydatra.Services.ServiceResponse(Of DocumentTypeDTO) = Nothing
        For Each i In ids
            response = _documentTypesService.LoadDocumentType(i)
            If response.HasError Then RuleViolationManager.Throw(response.Error)
            dtModels.Add(AutoMapper.Mapper.Map(Of DocumentTypeUIO)(response.Data))
        Next
        Return JsonNet(dtModels)
    End Function

End Class
