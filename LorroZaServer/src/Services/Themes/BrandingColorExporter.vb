Imports Sydatra.Core.Internals
Imports LorroZa.Core.Themes

Namespace Services.Themes
    ''' <summary>
    ''' Produces a downloadable branding-colour file. Export fills in the response metadata first,
    ''' then GetXML serializes the formatted branding values with a version, and Compress turns that
    ''' XML into the text written.
    ''' </summary>
    Friend NotInheritable Class BrandingColorExporter
        Inherits ColorExporter

        'Variables
        Friend Const FILE_EXT As String = ".bcx"  'nohtml

        'Configuration
        Friend Shared ReadOnly VER_MIN As New Version(6, 2, 0, 76)


        'Public Methods
        Friend Shared Function Export() As Sydatra.Services.Contracts.ExportResponse
            'Create response
            Dim resp As New Sydatra.Services.Contracts.ExportResponse With {
                .FileName = String.Concat("BrandingColors", FILE_EXT),
                .FilePath = GetFilePath(FILE_EXT),
                .MimeType = "application/octet-stream"
            }

            'Write file
            Dim text As String = Compress(GetXML())
            ' Writes to the path GetFilePath picked for this extension, and WriteAllText
            ' overwrites any file already there.
            System.IO.File.WriteAllText(resp.FilePath, text)

            ' The caller gets only the name, path and MIME type, because the content is already on
            ' disk at FilePath.
            Return resp
        End Function

        'Methods
        Private Shared Function GetXML() As String
            Dim version As Version = Global.LorroZa.Core.Application.GetVersion()
            ' Clamp so an export from an older build still carries at least VER_MIN and passes the
            ' importer's version check.
            If version < VER_MIN Then version = VER_MIN

            ' Branding carries every colour as one formatted string rather than as separate
            ' values.
            Return ContractSerializer.ToXML(New ExportedColors With {
                    .Branding = GetBrandingValues(),
                    .Version = version
                }, False)
        End Function

        Private Shared Function GetBrandingValues() As String
            ' ThemeColorValues.Format collapses the branding colour values into that single
            ' string.
            Return ThemeColorValues.Format(ThemeColors.GetBrandingColorValues)
        End Function
    End Class
End Namespace
