Imports LorroZa.Services.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Services
Imports Sydatra.Services

Namespace Themes
''' <summary>
''' Branding has no ID to load by: the current colours come from OnGenerate, and both create and
''' commit save the whole collection.
''' </summary>
Public Class BrandingArbiter
    'make sure the ID type matches the ID type of the target
    'the key and target type should match
    Inherits Arbiter(Of BrandingUIO, BrandingUIO)

    Private _colorService As IColorService = New ColorServiceClient()

    Protected Overrides Function OnGenerate() As BrandingUIO
        Dim response = _colorService.LoadBrandingColors()

        If response.HasError Then
            ' unlike OnLoad, OnGenerate doesn't seem to have the error reporting,
            ' we have to add it ourselves.
            Errors.AddError(response.Error)
        End If

        ' The mapping runs even when the load failed, on whatever Data the error response carries.
        Dim data = AutoMapper.Mapper.Map(Of BrandingColorCollectionUIO)(response.Data)

        Return New BrandingUIO With {
            .Colors = data
        }
    End Function

    Protected Overrides Sub OnCommit(dto As BrandingUIO)

        Dim colors = AutoMapper.Mapper.Map(Of BrandingColorCollection)(dto.Colors)

        Dim response = _colorService.SaveBrandingColors(colors)
        If response.HasError Then
            Errors.AddError(response.Error)
        End If

    End Sub

    Protected Overrides Sub OnCreate(dto As BrandingUIO)
        ' Create is the same save as commit.
        OnCommit(dto)
    End Sub

End Class

End Namespace
