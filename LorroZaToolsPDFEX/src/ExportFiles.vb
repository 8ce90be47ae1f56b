' Writes every stored file into a folder tree under a destination path, or in list mode only
' prints where each would go. Settings come from command-line switches through Init or from
' console prompts through Interactive, and both lead to Execute. Execute loads all file IDs, then
' runs ExportFile for each inside its own session and transaction. ExportFile builds the target
' from GetParentPath and GetFolderPath, which cache results by ID for the whole run, and reroutes
' too-long paths into the $Long folder. Rerouted and rejected paths collect in LogBuffer, which
' Execute writes to $Paths.csv.
Imports System.IO
Imports System.Linq
Imports Sydatra.Core.CLI
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports LorroZa.Core
Imports LorroZa.Core.Explorer

Friend NotInheritable Class ExportFiles
	Inherits Command


#Region " Constructors "

	''' <summary>
	''' Prompts for layout, destination and confirmation, then runs Execute on a fresh instance;
	''' choosing 2 leaves Flat False, giving the hierarchical layout.
	''' </summary>
	Friend Shared Sub Interactive(clp As YACLParser, listOnly As Boolean)
		Dim export = New ExportFiles()
		export.ListOnly = listOnly

		Console.WriteLine()
		Console.WriteLine("1) Flat Entity Paths:")
		Console.WriteLine("   <parent1>/<folders>/<file>")
		Console.WriteLine()
		Console.WriteLine("2) Hierarchical Entity Paths:")
		Console.WriteLine("   <parentN>/.../<parent1>/<folders>/<file>")
		Console.WriteLine()
		Console.Write("Select Options: ")

		Select Case ReadKey(ConsoleKey.D1, ConsoleKey.D2)
			Case ConsoleKey.D1
				export.Flat = True
		End Select

		export.RootPath = ReadLine(True, "Destination Path: ")
		Try
			' Resolves a relative entry against the current directory; the too-long case becomes a
			' CommandException so it is reported as a plain message.
			export.RootPath = Path.GetFullPath(export.RootPath)
		Catch ex As PathTooLongException
			Throw New CommandException("Destination path is too long.")
		End Try

		Console.WriteLine()
		export.Log.InfoFormat("Destination: {0}", export.RootPath)
		Console.WriteLine()

		Console.Write("Export files to this destination? (y/n) ")
		If Confirm() Then
			Console.WriteLine()
			export.Execute(clp)
		End If
	End Sub

#End Region


#Region " Parsing Args "

	''' <summary>
	''' The first positional argument is the destination; a blank one stops the command before any
	''' database work.
	''' </summary>
	Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))
		Flat = clp("flat")
		ListOnly = clp("list")

		If args.MoveNext() Then RootPath = args.Current

		If String.IsNullOrWhiteSpace(RootPath) Then
			Throw New CommandException("Destination path is required.")
		End If

		Try
			RootPath = Path.GetFullPath(RootPath)
		Catch ex As PathTooLongException
			Throw New CommandException("Destination path is too long.")
		End Try
	End Sub

#End Region


	''' <summary>
	''' Execute's sessions need the application initialised first; the interactive path does this in
	''' Menu.InitDAL instead.
	''' </summary>
	Protected Overrides Sub Exec(clp As YACLParser)
		Application.InitCLI(GetConnectionString(clp, "PDFEX"))
		Execute(clp)
	End Sub


#Region " Execute() Methods "

	Protected Overrides Sub Execute(clp As YACLParser)
		If ListOnly Then
			Log.Info("Listing files ...")
		Else
			Log.Info("Exporting files ...")
		End If

		Dim files = GetFileIDs()
		Dim index = 1
		Dim count = files.Count

		For Each fileID In files
			' A per-file session and transaction means an exception from one file is logged and
			' the loop goes on with the next.
			Try
				Using New CoreSession()
					Using New CoreTransaction()
						ExportFile(fileID, index, count)
					End Using
				End Using
			Catch ex As Exception
				LogFile.Error("Failed to export file.", ex)
				Log.ErrorFormat("Failed to export file: {0}", ex.Message)
			End Try
			index += 1
		Next

		If Errors > 0 OrElse Warnings > 0 Then
			Console.WriteLine()
			If Errors > 0 Then Log.ErrorFormat("There were {0} files that could not be exported.", Errors)
			If Warnings > 0 Then Log.WarnFormat("There were {0} files moved to the {1} folder.", Warnings, LONG_FILES)
		End If

		Dim pathKey = Path.Combine(RootPath, "$Paths.csv")
		' Rows are written only when some path was rerouted or rejected; CreateDirectory is needed
		' because list mode creates nothing else. Otherwise a $Paths.csv from an earlier run is
		' deleted, which File.Delete does quietly when none exists.
		If LogBuffer.Length > 0 Then
			Directory.CreateDirectory(RootPath)
			System.IO.File.WriteAllText(pathKey, LogBuffer.ToString())
			Console.WriteLine()
			Log.WarnFormat("See '{0}' for path information.", pathKey)
		ElseIf Directory.Exists(RootPath) Then
			System.IO.File.Delete(pathKey)
		End If

		If Not ListOnly Then
			Console.WriteLine()
			Log.Info("Export complete.")
		End If
	End Sub

	Private Sub ExportFile(fileID As Integer, index As Integer, count As Integer)
		Console.WriteLine()
		If ListOnly Then
			Console.WriteLine("File {0} of {1}:", index, count)
		Else
			Console.WriteLine("Exporting file {0} of {1} ...", index, count)
		End If

		Dim entity = LorroZa.Core.Files.File.Load(fileID)

		Dim parentPath = GetParentPath(entity)
		Dim folderPath = GetFolderPath(entity)
		Dim fileName = entity.Name.Trim()
		Dim fileExt = entity.Extension.Trim()
		' Layout is RootPath\parent path\folder path\name, for example D:\Out\Group (2)\Acme
		' (7)\$\A\B\Report.pdf in hierarchical mode.
		Dim name = CleanName(fileName & fileExt)
		Dim filePath = Path.Combine(parentPath, folderPath)
		Dim pathName = Path.Combine(RootPath, filePath)
		Dim fullName = Path.Combine(pathName, name)

		' A clash with a file already on disk adds the entity ID, so Report.pdf becomes Report
		' (42).pdf; in list mode nothing is written, so only files present before the run can
		' clash.
		If System.IO.File.Exists(fullName) Then
			name = CleanName(String.Format("{0} ({1}){2}", fileName, entity.Id, fileExt))
			fullName = Path.Combine(pathName, name)
		End If

		' Limits are 248 characters for the folder and 260 for the full name; a 250-character
		' folder is reported as 250 - 247 = 3 characters too long.
		If (pathName.Length >= 248) OrElse (fullName.Length >= 260) Then
			' Take note that a long file was found.
			Dim badName = fullName
			If pathName.Length >= 248 Then
				Log.WarnFormat("Folder path is {0} characters too long.", pathName.Length - 247)
			Else
				Log.WarnFormat("Full path is {0} characters too long.", fullName.Length - 259)
			End If

			LogFile.Warn(fullName)
			Dim repositoryName = entity.RepositoryName
			' The fallback is the repository name plus the original extension, placed directly in
			' RootPath\$Long.
			name = repositoryName & fileExt

			pathName = Path.Combine(RootPath, LONG_FILES)
			fullName = Path.Combine(pathName, name)

			Log.WarnFormat("Moved file to {0} folder:", LONG_FILES)
			Log.Warn(fullName)

			If (pathName.Length >= 248) OrElse (fullName.Length >= 260) Then
				' The long file name is still too long!
				' Cannot export this file!
				If pathName.Length >= 248 Then
					Log.Error("Folder path still too long. File cannot be exported.")
				Else
					Log.Error("Full path still too long. File cannot be exported.")
				End If

				Log.Error(fullName)

				' A rejected file records intended path, fallback path and repository path,
				' tab-separated, and is counted and skipped without writing.
				LogBuffer.Append(badName).Append(vbTab)
				LogBuffer.Append(fullName).Append(vbTab)
				LogBuffer.AppendLine(entity.RepositoryPath)

				Errors += 1
				Return
			End If

			LogBuffer.Append(badName).Append(vbTab)
			LogBuffer.AppendLine(fullName)

			Warnings += 1
		Else
			LogConsole.Info(fullName)
		End If

		' FileMode.Create overwrites an existing file; content is copied with a 32 KB buffer.
		If Not ListOnly Then
			Directory.CreateDirectory(pathName)
			Using repoStream = entity.ToStream()
				Using fileStream = New FileStream(fullName, FileMode.Create, FileAccess.Write, FileShare.None)
					repoStream.CopyTo(fileStream, 32768)
				End Using
			End Using
		End If
	End Sub

	Private Function CleanName(src As String) As String
		' Each invalid character becomes one underscore, so a<>b becomes a__b.
		Return String.Join("_", src.Split(Path.GetInvalidFileNameChars()))
	End Function

#End Region


#Region " Hierarchy Methods "

	Private Function GetFolderPath(file As LorroZa.Core.Files.File) As String
		Dim folderPath As String = Nothing
		' Walks up from the file's folder, leaving out the top folder, which has no parent.
		If Not FolderPaths.TryGetValue(file.Folder.Id, folderPath) Then
			Dim paths = New List(Of String)()
			Dim folder = file.Folder

			While folder?.Parent IsNot Nothing
				paths.Add(CleanName(folder.Name.Trim()))
				folder = folder.Parent
			End While

			If Not Flat Then paths.Add("$")

			' Parts are collected leaf first and each later one is prepended: B inside A gives
			' A\B, and hierarchical mode adds $ on top, giving $\A\B.
			For Each part In paths
				If folderPath Is Nothing Then
					folderPath = part
				Else
					folderPath = Path.Combine(part, folderPath)
				End If
			Next

			FolderPaths(file.Folder.Id) = folderPath
		End If

		Return folderPath
	End Function

	Private Function GetParentPath(file As LorroZa.Core.Files.File) As String
		Dim parentPath As String = Nothing
		' Flat mode uses only the immediate parent as Name (Id); hierarchical mode prepends every
		' ancestor, so Acme (7) under Group (2) gives Group (2)\Acme (7). GetParentID().Value
		' requires each file to have a parent.
		If Not ParentPaths.TryGetValue(file.GetParentID().Value, parentPath) Then
			Dim parent = file.GetParent()

			If Flat Then
				Dim name = parent.Name.Trim()
				parentPath = CleanName(String.Format("{0} ({1})", name, parent.Id))
			Else
				Dim paths = New List(Of String)()

				While parent IsNot Nothing
					Dim name = parent.Name.Trim()
					paths.Add(CleanName(String.Format("{0} ({1})", name, parent.Id)))
					parent = parent.GetParent()
				End While

				For Each part In paths
					If parentPath Is Nothing Then
						parentPath = part
					Else
						parentPath = Path.Combine(part, parentPath)
					End If
				Next
			End If

			ParentPaths(file.GetParentID().Value) = parentPath
		End If

		Return parentPath
	End Function

#End Region


#Region " Data Methods "

	Private Function GetFileIDs() As List(Of Integer)
		Using New CoreSession()
			Using New CoreTransaction()
				' ToList materialises the IDs inside the session so the list outlives it.
				Return CurrentSession.CreateQuery("select Id from File", Nothing).List(Of Integer)().ToList()
			End Using
		End Using
	End Function

#End Region


#Region " Data Fields "

	Private Flat As Boolean
	Private ListOnly As Boolean
	Private RootPath As String
	Private ReadOnly FolderPaths As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
	Private ReadOnly ParentPaths As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
	''' <summary>
	''' Holds one row per rerouted or rejected file for $Paths.csv.
	''' </summary>
	Private ReadOnly LogBuffer As New System.Text.StringBuilder()

	Private Errors As Integer
	Private Warnings As Integer

	''' <summary>
	''' Subfolder of RootPath for files whose normal path is too long.
	''' </summary>
	Private Const LONG_FILES As String = "$Long"

#End Region


End Class
