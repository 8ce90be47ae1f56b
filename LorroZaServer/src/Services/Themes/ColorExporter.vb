' Exports the custom theme colors to a download file. The colors and a version go into
' ExportedColors, which is serialized to XML. The XML is UTF-8 encoded, GZip-compressed and
' Base64-encoded, then written as text to a uniquely named file in the shared folder. The base
' class provides the path and compression helpers, and the importer reverses them.
Imports System.IO
Imports System.IO.Compression
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports Sydatra.Services.Contracts
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Settings
Imports LorroZa.Core.Themes

Namespace Services.Themes

  ''' <summary>
  ''' Export custom colors.
  ''' </summary>
  Friend NotInheritable Class CustomColorExporter
    Inherits ColorExporter

#Region " Fields "

    Friend Const FILE_EXT As String = ".ccx"
    ''' <summary>
    ''' The version written into an export is never lower than this, and the importer rejects files
    ''' whose version is lower.
    ''' </summary>
    Friend Shared ReadOnly VER_MIN As New Version("6.2.0.76")

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Exports the custom colors as a compressed, Base64 encoded XML file.
    ''' </summary>
    Friend Shared Function Export() As ExportResponse
      Dim res As New ExportResponse()
      ' FileName is the name offered for download, while FilePath is the unique name on disk.
      res.FileName = $"CustomColors{FILE_EXT}"
      res.FilePath = GetFilePath(FILE_EXT)
      res.MimeType = "application/octet-stream"
      Dim b64 As String = Compress(GetXML())
      IO.File.WriteAllText(res.FilePath, b64)
      Return res
    End Function

    Private Shared Function GetXML() As String
      Dim ver As Version = Application.GetVersion
      If (ver < VER_MIN) Then
        ver = VER_MIN
      End If
      Dim exp As New ExportedColors() With
      {
        .Custom = ThemeColors.GetCustomColors(),
        .Version = ver
      }
      Return ContractSerializer.ToXML(exp, False)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Exports color entity as Base64 encoded XML.
  ''' </summary>
  Friend MustInherit Class ColorExporter

#Region " Shared Methods "

    ''' <summary>
    ''' Throws ActionBlocked when no shared folder is configured. CreateDirectory does nothing if
    ''' the folder already exists.
    ''' </summary>
    Protected Shared Function GetFilePath(ext As String) As String
      Dim sharedFolder As String = SystemSetting.GetSharedFolder()
      If (String.IsNullOrWhiteSpace(sharedFolder)) Then
        Throw New ServiceException(ServiceFault.ActionBlocked, "Application Work Directory is not set.")
      End If
      Directory.CreateDirectory(sharedFolder)

      ' Create unique file name.
      Dim fileName As String = Guid.NewGuid().ToString().ToUpper()
      Dim fullName As String = $"{fileName}{ext}"

      Return Path.Combine(sharedFolder, fullName)
    End Function

    Protected Shared Function Compress(xml As String) As String
      Dim data As Byte() = TextEncoding.UTF8.GetBytes(xml)
      Using input As New MemoryStream(data)
        Using output As New MemoryStream()
          ' The GZipStream must be disposed before output.ToArray, so the compressed data is fully
          ' flushed. Line breaks are inserted every 76 characters, and Base64 decoding ignores
          ' them.
          Using stream As New GZipStream(output, CompressionMode.Compress)
            input.CopyTo(stream)
          End Using
          Return Convert.ToBase64String(output.ToArray(), Base64FormattingOptions.InsertLineBreaks)
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
