' Loads and saves the licensing settings through the licensing service. Neither override reads ID,
' and IsCreateRequired returns False. Service errors from load and save are both added to Errors
' rather than thrown.
Imports Sydatra.Services
Imports LorroZa.Services.Licensing
Imports LorroZa.Web.UI.FeatureSets

Namespace Licensing

    Public Class LicensingArbiter
        Inherits ArbiterIdOfGuid(Of LicensingSettingsDTO, LicensingSettingsUIO)

        Private _licensingService As ILicensingService = New LicensingServiceClient

        Public Overrides Function IsCreateRequired() As Boolean
            Return False
        End Function

        Protected Overrides Function OnLoad() As LicensingSettingsDTO
            Dim result As ServiceResponse(Of LicensingSettingsDTO)

            ' LoadSettings takes no ID, unlike the per-record loads in the other arbiters.
            result = _licensingService.LoadSettings()
            If result.HasError Then
                Me.Errors.AddError(result.Error)
            End If

            ' Data is returned even when an error was just recorded.
            Return result.Data
        End Function

        Protected Overrides Sub OnCommit(dto As LicensingSettingsDTO)
            Dim result As ServiceResponse

            result = _licensingService.SaveSettings(dto)
            If result.HasError Then
                Me.Errors.AddError(result.Error)
            End If
        End Sub

    End Class

End Namespace
