' Loads, updates and creates one custom color through the color service, keyed by the arbiter's
' ID. Each hook records a service error in Errors rather than raising it. OnLoad still returns
' whatever Data the response carries.
Imports Sydatra.Services
Imports LorroZa.Services.Themes
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets

Namespace Themes
Public Class CustomColorArbiter
    Inherits ArbiterIdOfString(Of CustomColorDTO, CustomColorUIO)

    Private _colorService As IColorService = New ColorServiceClient()

    Protected Overrides Function OnLoad() As CustomColorDTO
        Dim response As ServiceResponse(Of CustomColorDTO) = _colorService.LoadCustomColor(Me.ID)
        If response.HasError Then Errors.AddError(response.Error)
        Return response.Data
    End Function

    Protected Overrides Sub OnCommit(dto As CustomColorDTO)
        Dim uio As New CustomColorUIO
        Dim response As ServiceResponse = _colorService.SaveCustomColor(dto)
        If response.HasError Then Errors.AddError(response.Error)
    End Sub

    Protected Overrides Sub OnCreate(dto As CustomColorDTO)
        Dim response As ServiceResponse = _colorService.AddCustomColor(dto)
        If response.HasError Then
            Errors.AddError(response.Error)
            Return
        End If
        ' The new ID is taken only after a successful add, so a failed create leaves ID unchanged.
        ID = dto.ID
    End Sub
End Class
End Namespace
