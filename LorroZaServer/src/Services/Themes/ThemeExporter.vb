' Writes a theme to a file in the application's shared folder, in the format ImportThemeTask
' reads. Export reads the theme XML from a database function and stamps the application version on
' its root. It then gzips the UTF-8 bytes and saves them as Base64 text under a random GUID name.
' It returns that path together with a download name built from the theme name.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports Sydatra.Core
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Services.Contracts
Imports LorroZa.Core
Imports LorroZa.Core.Themes

Namespace Services.Themes
    Friend NotInheritable Class ThemeExporter

#Region " Constants "

        ''' <summary>
        ''' This is the lowest version stamp written on export and the lowest accepted on import.
        ''' </summary>
        Friend Shared ReadOnly VER_MIN As New Version("6.2.0.72")

#End Region

#Region " Public Methods "

        Friend Shared Function Export(target As Theme) As ExportResponse
            Dim response As ExportResponse

            Dim xml As String
            Dim gzip As String

            ' Setup response.
            response = New ExportResponse()
            ' This is the display name for the download. The file on disk gets a separate random
            ' name, so theme names never clash on disk.
            response.FileName = GetFileName(target)
            response.FilePath = GetFilePath()
            response.MimeType = "application/octet-stream"

            ' Get theme content.
            xml = GetTheme(target.Id)

            ' Set version.
            xml = SetVersion(xml)

            ' Compress theme content.
            gzip = Compress(xml)

            ' Save compressed content.
            File.WriteAllText(response.FilePath, gzip)

            ' Return response.
            Return response
        End Function

#End Region

#Region " Private Methods "

        Private Shared Function GetTheme(themeID As Guid) As String
            Using cmd As IDbCommand = CurrentSession.CreateCommand("SELECT [dbo].[GetTheme](@themeID);", True)

                cmd.Parameters.Add(New SqlClient.SqlParameter("@themeID", themeID))

                Dim source As Object = cmd.ExecuteScalar()

                ' A missing theme and an SQL NULL result both give Nothing.
                If source Is Nothing OrElse source Is DBNull.Value Then Return Nothing

                Return CStr(source)

            End Using
        End Function

        Private Shared Function SetVersion(xml As String) As String
            Dim source As XDocument = XDocument.Parse(xml)
            Dim ver As Version = Application.GetVersion()

            ' Stamping at least VER_MIN keeps exported files above the importer's lower bound,
            ' even when the application version is older.
            If ver < VER_MIN Then ver = VER_MIN

            source.Root.@version = ver.ToString()

            ' Root.ToString writes only the root element, so any XML declaration returned by the
            ' database is dropped.
            Return source.Root.ToString()
        End Function

        Private Shared Function Compress(xml As String) As String
            Dim src() As Byte = TextEncoding.UTF8.GetBytes(xml)

            Using srcStream As New MemoryStream(src)
                Using dstStream As New MemoryStream()

                    ' The GZipStream must be disposed before dstStream.ToArray, because disposing
                    ' writes the final compressed block and footer. MemoryStream.ToArray still
                    ' works after the gzip stream has closed it.
                    Using gzStream As New GZipStream(dstStream, CompressionMode.Compress)

                        srcStream.CopyTo(gzStream)

                    End Using

                    ' The inserted line breaks are whitespace, which FromBase64String skips on
                    ' import.
                    Return Convert.ToBase64String(dstStream.ToArray(), Base64FormattingOptions.InsertLineBreaks)

                End Using
            End Using
        End Function

        Private Shared Function GetFileName(target As Theme) As String
            Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
            ' Each invalid character is replaced by "_". For example, "Dark/Blue" splits into
            ' "Dark" and "Blue" and joins to "Dark_Blue", giving "Dark_Blue.theme".
            Dim name As String = String.Join("_", target.Name.Split(invalidChars))

            Return String.Format("{0}.theme", name)
        End Function

        Private Shared Function GetFilePath() As String
            Dim dirPath As String = GetSharedFolder()
            Dim filePath As String

            ' CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(dirPath)

            filePath = Path.ChangeExtension(Guid.NewGuid().ToString().ToUpper(), ".theme")

            Return Path.Combine(dirPath, filePath)
        End Function

        Private Shared Function GetSharedFolder() As String
            Dim sharedFolder As String = Nothing

            Using New DataSession()

                sharedFolder = Core.Settings.SystemSetting.GetSharedFolder()

            End Using

            ' A blank setting stops the export with WorkDirectoryNotSet before any file is
            ' written.
            If String.IsNullOrWhiteSpace(sharedFolder) Then Throw New ServiceException(Global.LorroZa.Services.Themes.IThemeService.Error.WorkDirectoryNotSet, "Application Work Directory is not set.")

            Return sharedFolder
        End Function

#End Region

    End Class
End Namespace
