' Reads an exported colors file, rejects versions below BrandingColorExporter.VER_MIN and replaces
' the branding colors with the file's values. Import wraps any failure other than a
' ServiceException as an InvalidProperty ServiceException.
Imports System.IO
Imports LorroZa.Core.Themes

Namespace Services.Themes
    Friend NotInheritable Class BrandingColorImporter
        Inherits ColorImporter

        Friend Shared Sub Import(ByVal filePath As String)
            Try
                BrandingColorImporter.ImportColors(filePath)
            Catch ex As Sydatra.Server.Services.ServiceException
                ' Rethrown unchanged so the version error keeps its own error code instead of
                ' being rewrapped.
                Throw
            Catch ex As Exception
                Throw New Sydatra.Server.Services.ServiceException(ex, Sydatra.Server.Services.ErrorCode.InvalidProperty, "Invalid colors file.")
            End Try
        End Sub

        Private Shared Sub ImportColors(ByVal filePath As String)
            Dim colors As ExportedColors = GetColors(filePath)

            'Verify version compatibility
            If colors.Version < BrandingColorExporter.VER_MIN Then
                Throw New Sydatra.Server.Services.ServiceException(Sydatra.Server.Services.ErrorCode.VersionNotSupported, "Colors file version not supported: {0}", colors.Version)
            End If

            ImportBrandingColors(colors.Branding)
        End Sub

        Private Shared Sub ImportBrandingColors(ByVal csv As String)
            Dim newValues As New ThemeColorValues()
            Dim colorValues As ThemeColorValues = ThemeColorValues.Parse(csv)

            Dim def As ThemeColors = ThemeColors.GetBrandingColors()
            Dim m As ThemeColor
            Dim v As String

            ' Only IDs from the branding definitions are written: file IDs with no definition are
            ' dropped, and definitions missing from the file are set to Nothing.
            For Each m In def.Values
                v = Nothing
                If colorValues.TryGetValue(m.ID, v) Then
                    newValues(m.ID) = v
                Else
                    newValues(m.ID) = Nothing
                End If
            Next

            ThemeColors.SetBrandingColorValues(newValues)
        End Sub
    End Class
End Namespace
