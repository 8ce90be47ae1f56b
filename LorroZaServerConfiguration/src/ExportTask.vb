' Exports the server configuration into one archive file. The export reads XML fragments from
' database functions and writes them in turn to a temporary XML file between an opening and a
' closing config element. It also packs resource contents into a temporary ZIP file. A second step
' then copies both temporary files into the final archive as entries and deletes them. The result
' file path is published as a task status tag only after the archive has been fully written.
Imports System.IO
Imports System.IO.Compression
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Logging
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Resources

''' <summary>
''' Run is the entry point: it builds an instance and hands DoWork to the base task runner.
''' </summary>
Public NotInheritable Class ExportTask
  Inherits ConfigurationTask

  ''' <summary>
  ''' Stays empty until SaveConfig has closed the archive, so OnTaskStatus cannot report a partly
  ''' written file.
  ''' </summary>
  Private ConfigFile As String

  ''' <summary>
  ''' Final archive path, resolved by GetFilePath.
  ''' </summary>
  Private ReadOnly CFG_FilePath As String
  ''' <summary>
  ''' The temporary files share one new GUID name and sit in the archive's folder, so parallel
  ''' exports do not collide.
  ''' </summary>
  Private ReadOnly XML_FilePath As String
  Private ReadOnly ZIP_FilePath As String
  ''' <summary>
  ''' Written into the root element; clamped so it is never below VER_MIN.
  ''' </summary>
  Private ReadOnly Version As Version

  Private Sub New(filePath As String, isConsole As Boolean)
    MyBase.New(isConsole)
    CFG_FilePath = GetFilePath(filePath)
    Dim dir As String = Path.GetDirectoryName(CFG_FilePath)
    Dim name As String = Guid.NewGuid.ToString
    XML_FilePath = Path.Combine(dir, Path.ChangeExtension(name, ".bin"))
    ZIP_FilePath = Path.Combine(dir, Path.ChangeExtension(name, ".dat"))
    Version = Core.Application.GetVersion
    If Version < VER_MIN Then Version = VER_MIN
  End Sub

  ''' <summary>
  ''' Returns a DTO carrying only the task Id; progress and the result path come later through task
  ''' status.
  ''' </summary>
  Public Shared Function Run(Optional filePath As String = Nothing, Optional isConsole As Boolean = False) As TaskDTO
    With New ExportTask(filePath, isConsole)
      .RunTask(AddressOf .DoWork, Nothing)
      Return New TaskDTO(.Id)
    End With
  End Function

  Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
    ' Tags are added only on successful completion, and only once ConfigFile holds the archive
    ' path.
    If status.Complete AndAlso Not Failed Then
      If Not String.IsNullOrWhiteSpace(ConfigFile) Then
        status.Tags("path") = ConfigFile
        ' The name tag is a formatted "Config" file name with CONFIG_EXT, not the GUID-based name
        ' on disk.
        status.Tags("name") = Core.Application.FormatFileName("Config", CONFIG_EXT)
      End If
    End If
  End Sub

  Private Sub DoWork(state As Object)
    If Log.IsDebugEnabled Then Log.Debug("Exporting configuration ...")

    ' Two progress steps, one for building the XML and one for writing the archive; SaveConfig
    ' needs the temporary files ExportConfig produces.
    AddSteps(2)

    ExportConfig()
    NextStep(1)

    SaveConfig()
    NextStep(1)

    If Log.IsDebugEnabled Then Log.Debug("Configuration exported.")
  End Sub

  ''' <summary>
  ''' Queues every section exporter and then runs them between the root tags. Each exporter appends
  ''' its own fragment to the temporary XML file, so the sections end up as children of the config
  ''' element.
  ''' </summary>
  Private Sub ExportConfig()

    AddAction(AddressOf ExportDocumentTypes)
    AddAction(AddressOf ExportEntityTypes)
    AddAction(AddressOf ExportExpressions)

    AddAction(AddressOf ExportExtensions)

    AddAction(AddressOf ExportGroups)

    AddAction(AddressOf ExportJobs)

    AddAction(AddressOf ExportProcesses)

    AddAction(AddressOf ExportQueryTemplates)

    AddAction(AddressOf ExportReports)

    AddAction(AddressOf ExportResources)

    AddAction(AddressOf ExportRules)
    AddAction(AddressOf ExportRuleScriptTags)

    AddAction(AddressOf ExportSearchGroups)
    AddAction(AddressOf ExportSelectionLists)
    AddAction(AddressOf ExportSettings)

    AddAction(AddressOf ExportTags)
    AddAction(AddressOf ExportThemes)

    AddAction(AddressOf ExportVariables)
    AddAction(AddressOf ExportViews)

    ' Creates or overwrites the temporary XML file, so every later append lands after this opening
    ' tag.
    CreateText($"<config version=""{Version}"">")

    ExecuteActions()

    AppendText($"</config>")
  End Sub

  Private Sub SaveConfig()

    SetInfo("Saving configuration file ...")

    ' FileMode.Create overwrites any existing file at the target path.
    Using stream As New FileStream(CFG_FilePath, FileMode.Create)
      Using zip As New ZipArchive(stream, ZipArchiveMode.Create)

        SaveConfigXML(zip)
        ' The XML entry is added first; the resources entry is added only if ExportResources
        ' produced a ZIP file.
        SaveConfigZIP(zip)

      End Using
    End Using

    ConfigFile = CFG_FilePath
  End Sub

  Private Sub SaveConfigXML(zip As ZipArchive)
    Dim entry As ZipArchiveEntry = zip.CreateEntry(CONFIG_XML)
    Using inStream As New FileStream(XML_FilePath, FileMode.Open, FileAccess.Read)
      Using zipStream As Stream = entry.Open()
        ' The XML is also deflate-compressed inside the entry, so readers must inflate the entry
        ' content themselves. leaveOpen is True because the outer Using disposes the entry stream.
        Using outStream As New DeflateStream(zipStream, CompressionMode.Compress, True)
          inStream.CopyTo(outStream)
        End Using
      End Using
    End Using
    File.Delete(XML_FilePath)
  End Sub

  Private Sub SaveConfigZIP(zip As ZipArchive)
    ' The resources ZIP is copied as-is into the entry, giving a ZIP nested inside the archive.
    If File.Exists(ZIP_FilePath) Then
      Using zipStream As Stream = zip.CreateEntry(CONFIG_ZIP).Open()
        Using inStream As New FileStream(ZIP_FilePath, FileMode.Open, FileAccess.Read)
          inStream.CopyTo(zipStream)
        End Using
      End Using
      File.Delete(ZIP_FilePath)
    End If
  End Sub

#Region " Export Methods "

  Private Sub ExportDocumentTypes()
    SetInfo("Exporting Document Types ...")
    AppendXML("SELECT [dbo].[ExportDocumentTypes]();")
  End Sub

  ''' <summary>
  ''' Lists the entity types first, then appends each type's full definition inside one entTypes
  ''' wrapper. If the list query returns nothing, no wrapper is written.
  ''' </summary>
  Private Sub ExportEntityTypes()
    SetInfo("Exporting Entity Types ...")

    Dim root As XElement = GetXML("SELECT [dbo].[ExportEntityTypes]();")
    If root IsNot Nothing Then
      AppendText("<entTypes>")
      For Each type As XElement In root.Elements("type")
        ExportEntityType(type)
      Next
      AppendText("</entTypes>")
    End If
  End Sub

  Private Sub ExportEntityType(type As XElement)
    ' Parsing to Integer means only a number is placed into the SQL text; a missing or non-numeric
    ' id throws.
    Dim typeId As Integer = Integer.Parse(type.@id)

    Dim sql As String = $"SELECT [dbo].[ExportEntityType]({typeId});"
    AppendXML(sql)
  End Sub

  Private Sub ExportExpressions()
    SetInfo("Exporting Expressions ...")
    AppendXML("SELECT [dbo].[ExportExpressions]();")
  End Sub

  Private Sub ExportExtensions()
    SetInfo("Exporting Extensions ...")
    AppendXML("SELECT [dbo].[ExportExtensions]();")
  End Sub

  Private Sub ExportGroups()
    SetInfo("Exporting Security Groups ...")
    AppendXML("SELECT [dbo].[ExportGroups]();")
  End Sub

  Private Sub ExportJobs()
    SetInfo("Exporting Jobs ...")
    AppendXML("SELECT [dbo].[ExportJobs]();")
  End Sub

  Private Sub ExportProcesses()
    SetInfo("Exporting Processes ...")
    AppendXML("SELECT [dbo].[ExportProcesses]();")
  End Sub

  Private Sub ExportQueryTemplates()
    SetInfo("Exporting Query Templates ...")
    AppendXML("SELECT [dbo].[ExportQueryTemplates]();")
  End Sub

  Private Sub ExportReports()
    SetInfo("Exporting Reports ...")
    AppendXML("SELECT [dbo].[ExportReports]();")
  End Sub

  Private Sub ExportResources()

    ' Removes any leftover resources ZIP, so SaveConfigXML-time checks see only a file built in
    ' this run.
    File.Delete(ZIP_FilePath)

    Dim xml As String = QueryXML("SELECT [dbo].[ExportResourceTree]();")
    If Not String.IsNullOrWhiteSpace(xml) Then

      SetInfo("Exporting Resources ...")

      Dim doc As XDocument = XDocument.Parse(xml)
      ' The resource tree XML itself becomes part of the configuration XML; the ZIP holds only the
      ' file contents.
      AppendDocument(doc)

      Using stream As New FileStream(ZIP_FilePath, FileMode.Create)
        Using zip As New ZipArchive(stream, ZipArchiveMode.Create)

          PackResources(zip, doc.Root, String.Empty)

        End Using
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Walks the tree depth first, packing a level's files before descending into its folders. It
  ''' forces a collection once per folder visited, including the root.
  ''' </summary>
  Private Sub PackResources(zip As ZipArchive, parent As XElement, path As String)
    PackResourceFiles(zip, parent)
    PackResourceFolders(zip, parent, path)
    GC.Collect()
  End Sub

  Private Sub PackResourceFiles(zip As ZipArchive, parent As XElement)
    For Each file As XElement In parent.Elements("file")
      Dim resId As Guid = Guid.Parse(file.@id)
      ' Each resource loads in its own data session. Ids with no stored resource are skipped
      ' without a message.
      Using New DataSession
        Dim res As Resource = Resource.Load(resId)
        If res IsNot Nothing Then

          SetAction("Packing {0}", res.Name)
          ' Entries are named by resource GUID alone in "D" form, so names stay flat and unique
          ' whatever the folder.
          Dim entryName As String = res.Id.ToString("D")

          Using stream As IO.Stream = zip.CreateEntry(entryName).Open
            res.WriteTo(stream)
          End Using
        End If
      End Using
    Next
  End Sub

  Private Sub PackResourceFolders(zip As ZipArchive, parent As XElement, path As String)
    For Each folder As XElement In parent.Elements("folder")
      Dim name As String = folder.@name
      ' Builds slash-separated paths, e.g. "" then "images/" then "images/icons/".
      Dim newPath As String = path & name & "/"
      PackResources(zip, folder, newPath)
    Next
  End Sub

  Private Sub ExportRules()
    SetInfo("Exporting Rules ...")
    AppendXML("SELECT [dbo].[ExportRules]();")
  End Sub

  Private Sub ExportRuleScriptTags()
    SetInfo("Exporting Rule Script Tags ...")
    AppendXML("SELECT [dbo].[ExportRuleScriptTags]();")
  End Sub

  Private Sub ExportSearchGroups()
    SetInfo("Exporting Search Groups ...")
    AppendXML("SELECT [dbo].[ExportSearchGroups]();")
  End Sub

  Private Sub ExportSelectionLists()
    SetInfo("Exporting Selection Lists ...")
    AppendXML("SELECT [dbo].[ExportSelectionLists]();")
  End Sub

  Private Sub ExportSettings()
    SetInfo("Exporting System Settings ...")
    AppendXML("SELECT [dbo].[ExportSettings]();")
  End Sub

  Private Sub ExportTags()
    SetInfo("Exporting Tags ...")
    AppendXML("SELECT [dbo].[ExportTags]();")
  End Sub

  Private Sub ExportThemes()
    SetInfo("Exporting Themes ...")
    AppendXML("SELECT [dbo].[ExportThemes]();")
  End Sub

  Private Sub ExportVariables()
    SetInfo("Exporting Variables ...")
    AppendXML("SELECT [dbo].[ExportVariables]();")
  End Sub

  Private Sub ExportViews()
    SetInfo("Exporting Views ...")
    AppendXML("SELECT [dbo].[ExportViews]();")
  End Sub

#End Region

#Region " Common "

  Private Sub CreateText(text As String)
    File.WriteAllText(XML_FilePath, text & vbCrLf, TextEncoding.UTF8)
  End Sub

  Private Sub AppendDocument(doc As XDocument)
    File.AppendAllText(XML_FilePath, doc.Format(True), TextEncoding.UTF8)
  End Sub

  Private Sub AppendText(text As String, Optional format As Boolean = False)
    File.AppendAllText(XML_FilePath, text & vbCrLf, TextEncoding.UTF8)
  End Sub

  Private Sub AppendXML(sql As String)
    Dim xml As String = QueryXML(sql)
    ' Null, DBNull or whitespace-only results add nothing to the file.
    If Not String.IsNullOrWhiteSpace(xml) Then
      Dim doc As XDocument = XDocument.Parse(xml)
      AppendDocument(doc)
    End If
  End Sub

  Private Function GetXML(sql As String) As XElement
    Dim xml As String = QueryXML(sql)
    If String.IsNullOrWhiteSpace(xml) Then Return Nothing
    Return XDocument.Parse(xml).Root
  End Function

  Private Function QueryXML(sql As String) As String
    Dim obj As Object = ExecuteScalar(sql)
    If obj Is Nothing Then Return Nothing
    Return CStr(obj)
  End Function

  Private Function ExecuteScalar(sql As String) As Object
    Using New DataSession
      Using cmd As IDbCommand = CurrentSession.CreateCommand(sql, True)
        Dim val As Object = cmd.ExecuteScalar
        ' DBNull is mapped to Nothing, so callers test only for Nothing.
        If val Is Nothing OrElse val Is DBNull.Value Then Return Nothing
        Return val
      End Using
    End Using
  End Function

  Private Function GetFilePath(filePath As String) As String
    If Not String.IsNullOrWhiteSpace(filePath) Then
      ' A path without an extension gets CONFIG_EXT, e.g. "backup" becomes "backup" plus
      ' CONFIG_EXT. Relative paths are resolved against the current directory.
      If Not Path.HasExtension(filePath) Then filePath = Path.ChangeExtension(filePath, CONFIG_EXT)
      Return Path.GetFullPath(filePath)
    Else
      ' With no path given, a GUID-named file goes in the shared folder. The folder is created
      ' first if it is missing.
      Dim dir As String = GetSharedFolder()
      Directory.CreateDirectory(dir)
      Dim name As String = String.Format("{0:D}{1}", Guid.NewGuid, CONFIG_EXT)
      Return Path.Combine(dir, name)
    End If
  End Function

#End Region

End Class
