' Links the theme editor to the theme service for loading by ID, saving and adding. Service
' failures are recorded in Errors instead of being thrown, so each step still returns normally.
Imports LorroZa.Services.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Shared.Modules.Themes

Namespace Themes
Public Class ThemeArbiter
    Inherits ArbiterIdOfGuid(Of ThemeDTO, ThemeUIO)

    Private _themeService As IThemeService = New ThemeServiceClient()

    Protected Overrides Function OnLoad() As ThemeDTO
        Dim response = _themeService.LoadTheme(ID)
        If response.HasError Then
            Errors.AddError(response.Error)
        End If
        ' Data is returned even when HasError is set, so check Errors before using the result.
        Return response.Data
    End Function

    Protected Overrides Sub OnCommit(dto As ThemeDTO)

        Dim themeTarget As New ThemeUIO

        Dim response = _themeService.SaveTheme(dto)
        If response.HasError Then
            Errors.AddError(response.Error)
        End If
    End Sub

    Protected Overrides Sub OnCreate(dto As ThemeDTO)
        Dim response = _themeService.AddTheme(dto)
        If response.HasError Then
            Errors.AddError(response.Error)
        Else
            ' The new key becomes ID only when the add succeeds, so later loads target the created
            ' theme.
            ID = response.Data
        End If
    End Sub
End Class
End Namespace
