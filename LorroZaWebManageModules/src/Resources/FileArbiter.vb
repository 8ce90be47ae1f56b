' Loads and saves one resource file's metadata through the resource file service, as the arbiter
' behind the file editing features. A load runs only when an ID is set, and a successful save
' clears ResourceCache so later reads see the change.
Imports LorroZa.Services.Resources
Imports LorroZa.Web.Shared.Modules.Resources
Imports LorroZa.Web.UI.FeatureSets

Namespace Resources

    Public Class FileArbiter
        Inherits ArbiterIdOfGuid(Of FileMetadataDTO, FileMetadataUIO)

        Private _resourceFileService As IResourceFileService = New ResourceFileServiceClient


        Protected Overrides Function OnLoad() As FileMetadataDTO
            Dim result As FileMetadataDTO = Nothing
            Dim response As Sydatra.Services.ServiceResponse(Of FileMetadataDTO) = Nothing

            If ID.HasValue Then
                response = _resourceFileService.LoadFileMetadata(ID.Value)


                If response.HasError Then
                    ' A load error goes to RuleViolationManager.Throw instead of the Errors list
                    ' that OnCommit uses.
                    RuleViolationManager.Throw(response.Error)
                Else
                    result = response.Data
                End If
            End If

            Return result
        End Function

        Protected Overrides Sub OnCommit(dto As FileMetadataDTO)
            Dim response As Sydatra.Services.ServiceResponse = _resourceFileService.SaveFileMetadata(dto)

            If response.HasError Then
                Me.Errors.AddError(response.Error)
            Else
                ResourceCache.Invalidate()
            End If


        End Sub

    End Class

End Namespace
