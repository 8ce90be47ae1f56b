' Loads a single license by ID through the licensing service. OnCommit is empty, so the license is
' never saved back.
Imports Sydatra.Services
Imports LorroZa.Services.Licensing
Imports LorroZa.Web.UI.FeatureSets

Namespace Licensing

    Public Class LicenseArbiter
        Inherits ArbiterIdOfGuid(Of LicenseDTO, LicenseUIO)

        Private _licenseService As ILicenseService = New LicenseServiceClient

        Protected Overrides Function OnLoad() As LicenseDTO
            Dim result As ServiceResponse(Of LicenseDTO)

            result = _licenseService.GetLicense(Me.ID.Value)
            ' Unlike JobArbiter, a load error is recorded in Errors and result.Data is still
            ' returned.
            If result.HasError Then
                Me.Errors.AddError(result.Error)
            End If

            Return result.Data
        End Function

        Protected Overrides Sub OnCommit(dto As LicenseDTO)

        End Sub

    End Class
End Namespace
