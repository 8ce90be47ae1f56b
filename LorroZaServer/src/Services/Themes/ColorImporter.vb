' Imports custom theme colors from a file produced by the exporter. The file text is
' Base64-decoded, GZip-decompressed and read as UTF-8 XML into ExportedColors. The file's version
' is then checked against the exporter's minimum. The colors are rebuilt and handed to
' ThemeColors.SetCustomColors. Every failure reaches the caller as a ServiceException.
Imports System.IO
Imports System.IO.Compression
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports Sydatra.Server.Services
Imports LorroZa.Core.Settings
Imports LorroZa.Core.Themes

Namespace Services.Themes

  ''' <summary>
  ''' Import color from a .ccx file.
  ''' </summary>
  Friend NotInheritable Class CustomColorImporter
    Inherits ColorImporter

#Region " Methods "

    Friend Shared Sub Import(filePath As String)
      Try
        ImportColors(filePath)
      Catch ex As ServiceException
        Throw
      Catch ex As Exception
        Throw New ServiceException(ex, ServiceFault.InvalidFile, "Invalid colors file.")
      End Try
    End Sub

#End Region

#Region " Implementation "

    Private Shared Sub ImportColors(filePath As String)
      Dim exp As ExportedColors = GetColors(filePath)
      ' Files from before CustomColorExporter.VER_MIN are rejected rather than partly imported.
      If (exp.Version < CustomColorExporter.VER_MIN) Then
        Throw New ServiceException(ServiceFault.FileVersionNotSupported, "Colors file version not supported: {0}", exp.Version)
      End If
      ImportCustomColors(exp.Custom)
    End Sub

    Private Shared Sub ImportCustomColors(exported As ThemeColors)
      Dim custom As New ThemeColors()
      For Each src As ThemeColor In exported.Values
        ' Each color is copied field by field, and its Group is forced to "Custom" whatever the
        ' file says.
        Dim col As New ThemeColor() With
        {
          .ID = src.ID,
          .Group = "Custom",
          .Name = src.Name,
          .Description = src.Description,
          .DarkValue = src.DarkValue,
          .LightValue = src.LightValue
        }
        ' Colors are keyed by ID, so when two entries share an ID the later one wins.
        custom(col.ID) = col
      Next
      ThemeColors.SetCustomColors(custom)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Base class.
  ''' </summary>
  Friend MustInherit Class ColorImporter

#Region " Shared Methods "

    Protected Shared Function GetColors(filePath As String) As ExportedColors
      Dim b64 As String = IO.File.ReadAllText(filePath)
      Dim exp As ExportedColors = ContractSerializer.FromXML(Of ExportedColors)(Decompress(b64))
      ' A file without a version gets its own message here, before the version comparison in
      ' ImportColors.
      If (exp.Version Is Nothing) Then
        Throw New ServiceException(ServiceFault.FileVersionNotSupported, "Unable to determine version of the colors file.")
      End If
      Return exp
    End Function

    Protected Shared Function Decompress(b64 As String) As String
      Dim data As Byte() = Convert.FromBase64String(b64)
      Using input As New MemoryStream(data)
        Using output As New MemoryStream()
          ' This reverses Compress: the GZipStream reads the compressed bytes from input and
          ' writes plain bytes to output.
          Using stream As New GZipStream(input, CompressionMode.Decompress)
            stream.CopyTo(output)
          End Using
          Return TextEncoding.UTF8.GetString(output.ToArray())
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
