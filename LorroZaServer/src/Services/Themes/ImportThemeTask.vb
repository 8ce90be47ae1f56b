' Imports a theme from an uploaded file as a background service task, either into a new theme or
' onto an existing one. Run builds the task and hands Execute to RunTask. Execute queues four
' steps that share the Target and Source fields and must run in order: pick the target, read and
' unpack the file into XML, check its version stamp, then copy fields and colors onto the target.
' The file format is the one ThemeExporter writes: Base64 text of gzipped UTF-8 XML with a version
' attribute on the root element.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Sydatra.Data
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Themes
Imports LorroZa.Services.Themes
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities

Namespace Services.Themes
    Friend NotInheritable Class ImportThemeTask
        Inherits ServiceTask

#Region " Properties "

        Private ReadOnly Request As ThemeImportRequest
        ''' <summary>
        ''' A value means the import updates that existing theme. Nothing means a new theme is
        ''' created with the name from the request.
        ''' </summary>
        Private ReadOnly ThemeID As Guid?

        ''' <summary>
        ''' InitTarget sets Target and LoadSource sets Source, and the later steps read them. They
        ''' stay unset until those actions have run.
        ''' </summary>
        Private Target As Theme
        Private Source As XDocument

#End Region

#Region " Constructors "

        Private Sub New(request As ThemeImportRequest, themeID As Guid?)
            Me.Request = request
            Me.ThemeID = themeID
        End Sub

#End Region

#Region " Public Methods "

        Friend Shared Function Run(request As ThemeImportRequest, themeID As Guid?) As TaskDTO
            Dim task As New ImportThemeTask(request, themeID)

            ' The returned DTO carries the task's Id, so the caller can follow the task by it.
            task.RunTask(AddressOf task.Execute, Nothing)

            Return New TaskDTO(task.Id)
        End Function

#End Region

#Region " Private Methods "

        Private Sub Execute(state As Object)

            ' The session and transaction wrap every queued action, so all database work of the
            ' import shares one transaction.
            Using New CoreSession()
                Using New CoreTransaction()

                    ' Order matters: CheckVersion and ImportTheme read Source, and ImportTheme
                    ' writes into Target.
                    AddAction(AddressOf InitTarget)
                    AddAction(AddressOf LoadSource)
                    AddAction(AddressOf CheckVersion)
                    AddAction(AddressOf ImportTheme)

                    ExecuteActions()

                End Using
            End Using

        End Sub

        Private Sub InitTarget()

            If ThemeID IsNot Nothing Then
                Target = Theme.Load(ThemeID.Value)
            Else
                Target = New Theme(Request.ThemeName, Nothing)
            End If

        End Sub

        Private Sub LoadSource()
            Dim str As String

            SetInfo("Loading theme file ...")

            ' The file holds Base64 text, and Decompress turns it back into the XML string.
            str = Decompress(File.ReadAllText(Request.FilePath))

            Source = XDocument.Parse(str)
        End Sub

        Private Sub CheckVersion()
            Dim elem As XElement = Source.Root
            Dim ver As String = elem.@version

            If ver Is Nothing Then
                AddWarn("Theme file version: UNKNOWN")
                FailTask("Theme file not supported.")
            End If

            Dim fileVersion As New Version(elem.@version)

            AddInfo("Theme file version: {0}", fileVersion)

            ' Files stamped below VER_MIN, the lowest version the exporter writes, are rejected.
            If fileVersion < ThemeExporter.VER_MIN Then
                AddWarn("The version must be at least {0}.", ThemeExporter.VER_MIN)
                FailTask("Theme file not supported.")
            End If

            Dim maxVersion As Version = GetMaxVersion()

            If fileVersion > maxVersion Then
                AddWarn("The version must be less than {0}.", maxVersion)
                FailTask("Theme file not supported.")
            End If

        End Sub

        Private Function GetMaxVersion() As Version
            Dim current As Version = Application.GetVersion()

            Return New Version(current.Major, current.Minor, current.Build + 1, 0)
        End Function

        Private Sub ImportTheme()
            Dim elem As XElement

            SetInfo("Importing theme ...")

            elem = Source.Root

            Target.Description = GetString(elem.Elements("Description"))

            Target.EditorTheme = GetString(elem.Elements("EditorTheme"))
            ' GetBoolean throws when the element is missing or its text is not "true" or "false",
            ' because Boolean.Parse rejects Nothing and other text.
            Target.IsDark = GetBoolean(elem.Elements("IsDark"))
            Target.IsExtended = GetBoolean(elem.Elements("IsExtended"))
            ImportColors(Target.Colors, GetColors(elem.Elements("Colors")))

            ' Only a new theme gets its colors backed up and is persisted here. An existing theme
            ' is only changed in memory within this method.
            If ThemeID Is Nothing Then
                Target.BackupColors()
                Target.Persist()
            End If

        End Sub

        Private Sub ImportColors(dst As ThemeColorValues, src As ThemeColorValues)
            Dim colors As ThemeColors = ThemeColors.GetThemeColors()

            For Each entry As KeyValuePair(Of String, String) In src
                Dim id As String = entry.Key
                Dim value As String = entry.Value
                Dim item As ThemeColor = Nothing

                ' Ids that are not among the defined theme colors are ignored, so a file cannot
                ' add colors the application does not define.
                If colors.TryGetValue(id, item) Then

                    ' A required color left blank falls back to white and logs a warning instead
                    ' of failing the import.
                    If item.IsRequired AndAlso String.IsNullOrWhiteSpace(value) Then
                        value = "#FFFFFF"

                        Dim message As TaskMessageDTO = CreateWarn("{0} is required.", item.Name)
                        ' The format string uses index 1, so it shows the substituted value, not
                        ' the name.
                        message.AddWarn("Color set to {1}.", item.Name, value)

                        AddMessage(message)
                    End If

                    dst(id) = value
                End If
            Next
        End Sub

        Private Shared Function Decompress(src As String) As String
            ' FromBase64String skips whitespace, so the line breaks the exporter inserts do not
            ' break decoding.
            Dim gzip() As Byte = Convert.FromBase64String(src)

            Using srcStream As New MemoryStream(gzip)
                Using dstStream As New MemoryStream()

                    Using gzStream As New GZipStream(srcStream, CompressionMode.Decompress)

                        gzStream.CopyTo(dstStream)

                    End Using

                    Return TextEncoding.UTF8.GetString(dstStream.ToArray())

                End Using
            End Using
        End Function

        Private Shared Function GetBoolean(src As IEnumerable(Of XElement)) As Boolean
            Return Boolean.Parse(GetString(src))
        End Function

        Private Shared Function GetColors(src As IEnumerable(Of XElement)) As ThemeColorValues
            Return ThemeColorValues.Parse(GetString(src))
        End Function

        Private Shared Function GetString(src As IEnumerable(Of XElement)) As String
            ' Only the first matching element is read, and a missing element yields Nothing.
            Dim elem As XElement = src.FirstOrDefault()

            If elem Is Nothing Then Return Nothing

            Return elem.Value.TrimOrNull()
        End Function

#End Region

    End Class
End Namespace
