' Imports a packaged configuration file: it opens the file as a zip archive, reads a
' deflate-compressed XML document from one entry, copies an optional nested backup entry to a
' shared folder, and checks the document's version against the running application. RunImport then
' passes the XML root through the handler list in three full passes: PreImport, Import, then
' Update. Handlers share the lookup tables kept here: per-type maps from IDs in the file to local
' IDs, resource paths, renamed query columns and single-select IDs. IDs must be registered through
' RegisterID before ResolveID or a Load helper can look them up.
Imports System.IO
Imports System.IO.Compression

Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Services.Tasks

Imports LorroZa.Core
Imports LorroZa.Core.Collaborate
Imports LorroZa.Core.Extensions
Imports LorroZa.Server.Configuration.Handlers

Public NotInheritable Class ImportTask : Inherits ConfigurationTask


	''' <summary>
	''' Set only when the archive holds the nested backup entry, and otherwise left Nothing; it is
	''' Friend so handlers can read the extracted file's location.
	''' </summary>
	Friend ZIP_FilePath As String

	Private ReadOnly CFG_FilePath As String


	''' <summary>
	''' Each pass calls the handlers in the order they are added here, so a handler that resolves
	''' IDs depends on an earlier handler, or an earlier pass, having registered them.
	''' </summary>
	Private Sub New(filePath As String, isConsole As Boolean)
		MyBase.New(isConsole)

		Me.CFG_FilePath = GetFilePath(filePath)

		Me.Handlers.Add(New TagHandler(Me))

		Me.Handlers.Add(New ExpressionHandler(Me))
		Me.Handlers.Add(New VariableHandler(Me))

		Me.Handlers.Add(New ResourceHandler(Me))

		Me.Handlers.Add(New SettingHandler(Me))

		Me.Handlers.Add(New TemplateHandler(Me))
		Me.Handlers.Add(New ThemeHandler(Me))

		Me.Handlers.Add(New GroupHandler(Me))

		Me.Handlers.Add(New SelectionListHandler(Me))
		Me.Handlers.Add(New ExtensionHandler(Me))

		Me.Handlers.Add(New EntityTypeHandler(Me))
		Me.Handlers.Add(New DocumentTypeHandler(Me))

		Me.Handlers.Add(New ProcessHandler(Me))

		Me.Handlers.Add(New SearchGroupHandler(Me))

		Me.Handlers.Add(New ViewHandler(Me))

		Me.Handlers.Add(New RuleScriptTagHandler(Me))
		Me.Handlers.Add(New RulesHandler(Me))

		Me.Handlers.Add(New JobHandler(Me))

		Me.Handlers.Add(New ReportHandler(Me))
	End Sub


	''' <summary>
	''' Builds the task, hands RunImport to RunTask with no state object, and returns a DTO carrying
	''' only the task id.
	''' </summary>
	Public Shared Function Run(filePath As String, Optional isConsole As Boolean = False) As TaskDTO
		Dim t As New ImportTask(filePath, isConsole)

		t.RunTask(AddressOf t.RunImport, Nothing)

		Return New TaskDTO(t.Id)
	End Function


	Private Sub RunImport(state As Object)
		' Load
		AddSteps(Handlers.Count * 3 + 1)

		Dim cfgDoc As XElement = ExtractConfig()
		NextStep(1)

		' 1st Pass
		For Each hndlr As ImportHandler In Handlers
			' Every handler finishes PreImport before any handler starts Import, so the second
			' pass can rely on all first-pass work.
			hndlr.PreImport(cfgDoc)
			NextStep(1)
		Next

		' 2nd Pass
		For Each hndlr As ImportHandler In Handlers
			hndlr.Import(cfgDoc)
			NextStep(1)
		Next

		' 3rd Pass
		For Each hndlr As ImportHandler In Handlers
			' Update runs only after all handlers have imported, so references between items
			' created by different handlers can be resolved here.
			hndlr.Update(cfgDoc)
			NextStep(1)
		Next
	End Sub


	Private Function ExtractConfig() As XElement
		Dim cfg_ext As String = IO.Path.GetExtension(CFG_FilePath)
		' String.Equals compares ordinally, so an extension that differs from CONFIG_EXT only in
		' letter case is rejected.
		If Not String.Equals(cfg_ext, CONFIG_EXT) Then
			AddWarn("Invalid file extension: {0}", cfg_ext)

			FailTask("Configuration file must have a '{0}' extension.", CONFIG_EXT)
		End If

		AddInfo("Loading configuration ...")

		Dim cfg_doc As XDocument = Nothing

		Try

			' The XML is parsed and the backup copied while the archive is still open, since both
			' read entry streams from it.
			Using fstrm As FileStream = IO.File.Open(CFG_FilePath, FileMode.Open, FileAccess.Read)
				Using zip As ZipArchive = New ZipArchive(fstrm, ZipArchiveMode.Read)
					cfg_doc = ExtractConfigXML(zip)

					ExtractConfigZIP(zip)
				End Using
			End Using

		Catch ex As InvalidDataException
			' Raised when the file cannot be read as a zip archive, or when the entry's data is
			' not valid deflate data.
			FailTask("Invalid configuration file. Possibly older file format.")
		End Try

		CheckVersion(cfg_doc.Root)

		Return cfg_doc.Root
	End Function

	''' <summary>
	''' The entry holds raw deflate data, so its stream is decompressed a second time by
	''' DeflateStream and buffered in memory before parsing.
	''' </summary>
	Private Function ExtractConfigXML(zip As ZipArchive) As XDocument
		Dim cfg_zipArch As ZipArchiveEntry = zip.GetEntry(CONFIG_XML)
		If (cfg_zipArch Is Nothing) Then
			FailTask("Invalid configuration file. Possibly older file format.")
		End If

		Using xmlStrm As Stream = cfg_zipArch.Open()
			Using memStrm As New MemoryStream()
				Using dfltStrm As New DeflateStream(xmlStrm, CompressionMode.Decompress)
					dfltStrm.CopyTo(memStrm)
				End Using

				' CopyTo leaves the position at the end, and without rewinding, Load would see no
				' data.
				memStrm.Seek(0, SeekOrigin.Begin)

				Return XDocument.Load(memStrm)
			End Using
		End Using
	End Function

	''' <summary>
	''' A missing backup entry is not an error. The copy gets a fresh GUID name in "D" format with a
	''' .dat extension, so repeated imports write separate files.
	''' </summary>
	Private Sub ExtractConfigZIP(zip As ZipArchive)
		Dim cfg_bkpZip As ZipArchiveEntry = zip.GetEntry(CONFIG_ZIP)
		If (cfg_bkpZip Is Nothing) Then
			Return
		End If

		Dim shrdFldr As String = GetSharedFolder()

		IO.Directory.CreateDirectory(shrdFldr)


		Dim zipFile As String = String.Format("{0:D}.dat", Guid.NewGuid())

		Me.ZIP_FilePath = IO.Path.Combine(shrdFldr, zipFile)

		Using fstrm As New FileStream(Me.ZIP_FilePath, FileMode.Create)
			Using zipStrm As Stream = cfg_bkpZip.Open()
				zipStrm.CopyTo(fstrm)
			End Using
		End Using
	End Sub

	''' <summary>
	''' The file version must satisfy VER_MIN &lt;= version &lt;= GetMaxVersion(); a missing version
	''' attribute is rejected before parsing.
	''' </summary>
	Private Sub CheckVersion(root As XElement)
		If (root.@version Is Nothing) Then
			AddWarn("Configuration file version: UNKNOWN")

			FailTask("Configuration file not supported.")
		End If

		Dim file_ver As Version = New Version(root.@version)

		AddInfo("Configuration file version: {0}", file_ver)

		If (file_ver < VER_MIN) Then
			AddWarn("The version must be at least {0}.", VER_MIN)

			FailTask("Configuration file not supported.")
		End If

		Dim max_ver As Version = GetMaxVersion()
		If (file_ver > max_ver) Then
			AddWarn("The version must be less than {0}.", max_ver)

			FailTask("Configuration file not supported.")
		End If
	End Sub


	Private Function GetMaxVersion() As Version
		Dim appVer As Version = Application.GetVersion()

		Return New Version(appVer.Major, appVer.Minor, appVer.Build + 1, 0)
	End Function


	''' <summary>
	''' A path with no extension gets CONFIG_EXT, so "backup" becomes "backup" plus that extension;
	''' a relative path is resolved against the current directory.
	''' </summary>
	Private Shared Function GetFilePath(filePath As String) As String
		If (Not Path.HasExtension(filePath)) Then
			filePath = Path.ChangeExtension(filePath, CONFIG_EXT)
		End If

		Return Path.GetFullPath(filePath)
	End Function


	Friend Sub AddResourcePath(path As String, id As Guid)
		' Dictionary.Add throws on a duplicate path, so each resource path may be registered only
		' once.
		ResourcePaths.Add(path, id)
	End Sub

	Friend Sub AddSingleSelectID(id As String)
		SingleSelectIDs.Add(id)
	End Sub


	''' <summary>
	''' Unlike ResolveID, an unmapped column ID yields Nothing instead of failing the task.
	''' </summary>
	Friend Function GetColumnID(oldID As String) As String
		Dim newID As String = Nothing

		If (Not QueryColumnIDs.TryGetValue(oldID, newID)) Then
			Return Nothing
		End If

		Return newID
	End Function

	Friend Function GetResourceID(path As String) As Guid?
		Dim id As Guid = Guid.Empty

		If (Not ResourcePaths.TryGetValue(path, id)) Then
			Return Nothing
		End If

		Return New Guid?(id)
	End Function


	''' <summary>
	''' Checks only the integer maps; GUID registrations are never seen here.
	''' </summary>
	Friend Function IsRegistered(Of T)(refID As Integer) As Boolean
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Integer, Integer) = Nothing

		If (Not RefIDs.TryGetValue(type, refs)) Then
			Return False
		End If

		Return refs.ContainsKey(refID)
	End Function

	Friend Function IsSingleSelectID(id As String) As Boolean
		Return SingleSelectIDs.Contains(id)
	End Function


	Friend Function LoadDocumentType(refID As Integer) As Files.DocumentType
		' Each Load helper maps the file's ID to the local ID, loads it, and fails the task when
		' nothing is found; the message reports the local ID, not refID.
		Dim id As Integer = Me.ResolveID(Of Files.DocumentType)(refID)

		Dim docType As Files.DocumentType

		docType = Files.DocumentType.Load(id)

		If (docType Is Nothing) Then
			FailTask(String.Format("Document Type '{0}' not found.", id))
		End If

		Return docType
	End Function

	Friend Function LoadEntityType(refID As Integer) As EntityType
		Dim id As Integer = Me.ResolveID(Of EntityType)(refID)

		Dim entType As EntityType

		entType = EntityType.Load(id)

		If (entType Is Nothing) Then
			FailTask(String.Format("Entity Type '{0}' not found.", id))
		End If

		Return entType
	End Function

	Friend Function LoadExtension(refID As Integer) As Extension
		Dim id As Integer = Me.ResolveID(Of Extension)(refID)

		Dim ext As Extension

		ext = Extension.Load(id)

		If (ext Is Nothing) Then
			FailTask(String.Format("Extension '{0}' not found.", id))
		End If

		Return ext
	End Function

	Friend Function LoadExtensionColumn(refID As Integer) As ExtensionColumn
		Dim id As Integer = Me.ResolveID(Of ExtensionColumn)(refID)

		Dim column As ExtensionColumn

		column = ExtensionColumn.Load(id)

		If (column Is Nothing) Then
			FailTask(String.Format("Extension Column '{0}' not found.", id))
		End If

		Return column
	End Function

	Friend Function LoadExplorerFolder(refID As Integer) As Explorer.ExplorerFolder
		Dim id As Integer = Me.ResolveID(Of Explorer.ExplorerFolder)(refID)

		Dim fldr As Explorer.ExplorerFolder

		fldr = Explorer.ExplorerFolder.Load(id)

		If (fldr Is Nothing) Then
			FailTask(String.Format("Explorer Folder '{0}' not found.", id))
		End If

		Return fldr
	End Function

	Friend Function LoadJob(refID As Guid) As Jobs.Job
		Dim id As Guid = Me.ResolveID(Of Jobs.Job)(refID)

		Dim job As Jobs.Job

		job = PersistableBase(Of Jobs.Job, Guid).Load(id)

		If (job Is Nothing) Then
			FailTask("Job not found: {0}", id)
		End If

		Return job
	End Function

	''' <summary>
	''' An unknown path yields Nothing rather than failing the task.
	''' </summary>
	Friend Function LoadResource(path As String) As Resources.Resource
		Dim resID As Guid? = GetResourceID(path)

		If (Not resID.HasValue) Then
			Return Nothing
		End If

		Return Resources.Resource.Load(resID.Value)
	End Function

	''' <summary>
	''' When safe is True, a missing script returns Nothing, but an unmapped refID still fails
	''' inside ResolveID.
	''' </summary>
	Friend Function LoadRuleScript(refID As Guid, Optional safe As Boolean = False) As Rules.RuleScript
		Dim id As Guid = Me.ResolveID(Of Rules.RuleScript)(refID)

		Dim script As Rules.RuleScript

		script = Rules.RuleScript.Load(id)

		If (script Is Nothing AndAlso Not safe) Then
			FailTask("Rule Script not found: {0}", id)
		End If

		Return script
	End Function

	Friend Function LoadSelectionList(refID As Integer) As SelectionList
		Dim id As Integer = Me.ResolveID(Of SelectionList)(refID)

		Dim list As SelectionList

		list = SelectionList.Load(id)

		If (list Is Nothing) Then
			FailTask(String.Format("Selection List '{0}' not found.", id))
		End If

		Return list
	End Function

	Friend Function LoadSelectionListItem(refID As Integer) As SelectionListItem
		Dim id As Integer = Me.ResolveID(Of SelectionListItem)(refID)

		Dim item As SelectionListItem

		item = SelectionListItem.Load(id)

		If (item Is Nothing) Then
			FailTask(String.Format("Selection List Item '{0}' not found.", id))
		End If

		Return item
	End Function


	''' <summary>
	''' The map for T is created on first use. Add throws if the same refID is registered twice for
	''' one type, while GUID and integer maps for the same T are kept apart.
	''' </summary>
	Friend Sub RegisterID(Of T)(refID As Guid, id As Guid)
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Guid, Guid) = Nothing

		If (Not RefGUIDs.TryGetValue(type, refs)) Then
			refs = New Dictionary(Of Guid, Guid)

			RefGUIDs(type) = refs
		End If

		refs.Add(refID, id)
	End Sub

	Friend Sub RegisterID(Of T)(refID As Integer, id As Integer)
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Integer, Integer) = Nothing

		If (Not RefIDs.TryGetValue(type, refs)) Then
			refs = New Dictionary(Of Integer, Integer)

			RefIDs(type) = refs
		End If

		refs.Add(refID, id)
	End Sub


	''' <summary>
	''' Strict lookup that fails the task when either the map for T or the refID is missing.
	''' </summary>
	Friend Function ResolveID(Of T)(refID As Guid) As Guid
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Guid, Guid) = Nothing

		If (Not RefGUIDs.TryGetValue(type, refs)) Then
			FailTask(String.Format("{0} map does not exist.", type.Name))
		End If

		Dim id As Guid

		If (Not refs.TryGetValue(refID, id)) Then
			FailTask(String.Format("{0} ID '{1}' does not exist.", type.Name, refID))
		End If

		Return id
	End Function

	Friend Function ResolveID(Of T)(refID As Integer) As Integer
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Integer, Integer) = Nothing

		If (Not RefIDs.TryGetValue(type, refs)) Then
			FailTask(String.Format("{0} map does not exist.", type.Name))
		End If

		Dim id As Integer

		If (Not refs.TryGetValue(refID, id)) Then
			FailTask(String.Format("{0} ID '{1}' does not exist.", type.Name, refID))
		End If

		Return id
	End Function


	''' <summary>
	''' Lenient lookup: an unmapped ID comes back unchanged, so with the map {5 → 12}, UpdateID(5)
	''' gives 12 and UpdateID(7) gives 7.
	''' </summary>
	Friend Function UpdateID(Of T)(refID As Guid) As Guid
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Guid, Guid) = Nothing

		If (Not RefGUIDs.TryGetValue(type, refs)) Then
			Return refID
		End If

		Dim uID As Guid

		If (Not refs.TryGetValue(refID, uID)) Then
			Return refID
		End If

		Return uID
	End Function

	Friend Function UpdateID(Of T)(refID As Integer) As Integer
		Dim type As Type = GetType(T)

		Dim refs As Dictionary(Of Integer, Integer) = Nothing

		If (Not RefIDs.TryGetValue(type, refs)) Then
			Return refID
		End If

		Dim uID As Integer = 0

		If (Not refs.TryGetValue(refID, uID)) Then
			Return refID
		End If

		Return uID
	End Function


	Friend Sub SetColumnID(oldID As String, newID As String)
		' The indexer overwrites, so a later mapping for the same old ID replaces the earlier one.
		QueryColumnIDs(oldID) = newID
	End Sub


	Private ReadOnly Handlers As New List(Of ImportHandler)


	Private ReadOnly QueryColumnIDs As New Dictionary(Of String, String)

	''' <summary>
	''' Keyed by GetType(T), so each entity type has its own ID space, and the same number may map
	''' differently for different types.
	''' </summary>
	Private ReadOnly RefGUIDs As New Dictionary(Of Type, Dictionary(Of Guid, Guid))
	Private ReadOnly RefIDs As New Dictionary(Of Type, Dictionary(Of Integer, Integer))

	Private ReadOnly ResourcePaths As New Dictionary(Of String, Guid)

	Private ReadOnly SingleSelectIDs As New HashSet(Of String)

End Class
