' Loads, saves and creates document types through a service client, with the Arbiter base working
' between DocumentTypeDTO and DocumentTypeUIO. A load error is raised through
' RuleViolationManager, while save and create errors are only recorded in Errors. After a
' successful create the id returned by the service is written to InnerTarget.
Imports LorroZa.Services.DocumentTypes
Imports LorroZa.Web.Shared.Modules.DocumentTypes
Imports Sydatra.Services
Imports LorroZa.Web.UI.FeatureSets

Namespace DocumentTypes

    Public Class DocumentTypeArbiter
        Inherits Arbiter(Of DocumentTypeDTO, DocumentTypeUIO)

#Region " Private Variables "
        ''' <summary>
        ''' One client per arbiter instance serves load, save and create.
        ''' </summary>
        Private _documentTypeService As IDocumentTypeService = New DocumentTypeServiceClient()
#End Region


#Region " Arbiter Implementations "

        Protected Overrides Function OnLoad() As DocumentTypeDTO
            Dim result As DocumentTypeDTO = Nothing
            ' ID.Value assumes the arbiter has been given an id before loading.
            Dim response As ServiceResponse(Of DocumentTypeDTO) = _documentTypeService.LoadDocumentType(ID.Value)
            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            Else
                result = response.Data
            End If
            Return result
        End Function

        Protected Overrides Sub OnCommit(dto As DocumentTypeDTO)
            Dim response As ServiceResponse = _documentTypeService.SaveDocumentType(dto)
            If response.HasError Then Errors.AddError(response.Error)
        End Sub

        Protected Overrides Sub OnCreate(dto As DocumentTypeDTO)
            Dim response As ServiceResponse(Of Integer?) = _documentTypeService.AddDocumentType(dto)
            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                InnerTarget.Id = response.Data.Value
            End If
        End Sub

#End Region

    End Class
End Namespace
