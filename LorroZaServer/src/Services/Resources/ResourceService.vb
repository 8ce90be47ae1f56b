' Exposes resource operations as a service and implements the zip unpack task behind one of them.
' GetPaths answers directly, while the move, delete, pack and unpack operations hand their request
' to a task class's Run and return the TaskDTO it gives back. UnPackTask reads the uploaded
' archive from memory and processes its entries in batches of ten, each inside its own
' DataSession. For each entry it builds the folders from the entry's directory part before
' creating the file. Decisions about folders (created, merged, skipped) are kept for the whole
' task, while resolved folders are cached only per batch, and duplicate names pause the task to
' ask the client unless an earlier answer was marked to repeat.
Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Resources
Imports LorroZa.Services.Resources
Imports LorroZa.Services.Resources.TaskReply

Namespace Services.Resources

    ''' <summary>
    ''' Thin service facade: it holds no state, and every operation except GetPaths delegates to a
    ''' task class.
    ''' </summary>
    Friend NotInheritable Class ResourceService
        Inherits ServiceHost(Of IResourceService, ResourceService)
        Implements IResourceService


        <SessionOperation()>
        Friend Function GetPaths(resourceIDs As GuidCollection) As ServiceResponse(Of StringCollection) Implements IResourceService.GetPaths
            Dim result As New StringCollection
            For Each resID As Guid In resourceIDs
                Dim res As Resource = Resource.Load(resID)
                ' Unknown ids are skipped rather than reported, so the result can be shorter than
                ' the input and positions need not line up.
                If res Is Nothing Then Continue For
                Dim path As String = res.GetPath("\")
                If String.IsNullOrWhiteSpace(path) Then Continue For
                ' Paths are built with backslashes and lose one leading separator, so a path like
                ' '\docs\a.txt' is returned as 'docs\a.txt'.
                If path.StartsWith("\") Then path = path.Substring(1)
                result.Add(path)
            Next
            Return New ServiceResponse(Of StringCollection)(result)
        End Function

        ''' <summary>
        ''' Move, delete, pack and unpack share one shape: the request goes to the matching task's
        ''' Run, and its TaskDTO is wrapped unchanged in the response.
        ''' </summary>
        <ServiceOperation()>
        Friend Function MoveResources(req As MoveRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.MoveResources
            Dim result As TaskDTO = MoveTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(result)
        End Function

        <ServiceOperation()>
        Friend Function DeleteResources(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.DeleteResources
            Dim result As TaskDTO = DeleteTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(result)
        End Function

        <ServiceOperation()>
        Friend Function PackResources(req As PackRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.PackResources
            Dim result As TaskDTO = PackTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(result)
        End Function

        <ServiceOperation()>
        Friend Function UnPackResources(req As UnPackRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.UnPackResources
            Dim result As TaskDTO = UnPackTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(result)
        End Function

    End Class


    ''' <summary>
    ''' Extracts a zip upload into the resource tree as a task that reports progress and asks the
    ''' client how to resolve name clashes.
    ''' </summary>
    Friend NotInheritable Class UnPackTask
        Inherits ResourceTask

        Private ReadOnly Request As UnPackRequest
        ''' <summary>
        ''' Ids of folders made by this task, so that later batches, whose cache starts empty, do
        ''' not mistake them for pre-existing duplicates.
        ''' </summary>
        Private ReadOnly FoldersCreated As New HashSet(Of Guid)
        ''' <summary>
        ''' Paths the client chose to merge, plus existing folders found below them, so that later
        ''' entries merge without asking again.
        ''' </summary>
        Private ReadOnly FoldersMerged As New HashSet(Of String)
        ''' <summary>
        ''' Paths whose entries are all dropped after a clash, so that only the first entry under
        ''' them raises a message.
        ''' </summary>
        Private ReadOnly FoldersSkipped As New HashSet(Of String)


        Private Sub New(req As UnPackRequest)
            Me.Request = req
        End Sub


        Friend Shared Function Run(req As UnPackRequest) As TaskDTO
            Dim task As New UnPackTask(req)
            ' UnPackResources is passed to RunTask as its body with no state; the returned DTO
            ' carries only the task's Id, not any result of the extraction.
            task.RunTask(AddressOf task.UnPackResources, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub UnPackResources(state As Object)
            ' FailTask is called for a blank name and for any extension other than .zip, compared
            ' case-insensitively, so 'Upload.ZIP' passes.
            If String.IsNullOrWhiteSpace(Request.FileName) Then
                FailTask("Source file name is required.")
            End If
            If Not String.Equals(IO.Path.GetExtension(Request.FileName), ".zip", StringComparison.OrdinalIgnoreCase) Then
                FailTask("Source file must be a .zip file.")
            End If
            'HACK: If RootID was set to Empty guid, assume null
            If Request.RootID.HasValue AndAlso Request.RootID.Value = Guid.Empty Then Request.RootID = Nothing
            ' Resolving the root path first, in its own session, also checks that the destination
            ' exists and is a folder; LoadRoot relies on this and checks only that it exists.
            Dim rootPath As String = LoadRootPath()
            ' sw1 times the whole extraction for the final message; sw2 is restarted by
            ' UnPackRange each time it reports progress.
            Dim sw1 As Stopwatch = Stopwatch.StartNew()
            Dim sw2 As Stopwatch = Stopwatch.StartNew()
            Using mem As New IO.MemoryStream(Request.Content)
                ' leaveOpen is True, so disposing the archive leaves the memory stream to its own
                ' Using block.
                Using zip As New IO.Compression.ZipArchive(mem, IO.Compression.ZipArchiveMode.Read, True)
                    Dim count As Integer = zip.Entries.Count
                    AddSteps(count)
                    Try
                        Dim max As Integer = count - 1
                        'Extract in batches of 10
                        For index As Integer = 0 To max Step 10
                            ' With 23 entries, max is 22 and the batches are 0-9, 10-19 and 20-22;
                            ' with no entries the loop never runs and 0 resources is reported.
                            Dim index2 As Integer = Math.Min(max, index + 10 - 1)
                            ' Each batch gets a fresh DataSession and reloads the root inside it,
                            ' so the root Resource used belongs to the current session.
                            Using New DataSession()
                                UnPackRange(LoadRoot(), rootPath, zip, index, index2, sw2)
                            End Using
                        Next
                        AddInfo("Extracted {0} resources.", count)
                        AddInfo("Elapsed Time: {0}", sw1.Elapsed.ToString("hh\:mm\:ss\.fff"))
                    Catch ex As CancelException
                        AddWarn("Operation cancelled by user.")
                    Catch ex As TimeoutException
                        AddError("Operation aborted due to response timeout.")
                    Catch ex As Exception
                        Throw
                    End Try
                End Using
            End Using
        End Sub

        Private Sub UnPackRange(root As Resource, rootPath As String, zip As IO.Compression.ZipArchive, index1 As Integer, index2 As Integer, sw As Stopwatch)
            ' The folder cache lives for one batch only, so Resource objects loaded in one session
            ' are not reused in the next.
            Dim cache As New Dictionary(Of String, Resource)
            For index As Integer = index1 To index2
                Dim e As IO.Compression.ZipArchiveEntry = zip.Entries(index)
                SetAction("Extracting {0} ...", e.FullName)
                UnPackResource(root, rootPath, e, cache)
                ' Progress is reported at most about every 1250 ms, giving the running count of
                ' entries handled so far.
                If sw.ElapsedMilliseconds >= 1250 Then
                    AddInfo("Extracted {0} resources ...", index + 1)
                    sw.Restart()
                End If
                NextStep(1)
            Next
        End Sub

        Private Sub UnPackResource(root As Resource, rootPath As String, entry As IO.Compression.ZipArchiveEntry, cache As Dictionary(Of String, Resource))
            Dim parent As Resource = root
            Dim parentPath As String = rootPath
            ' For 'a/b/c.txt' entPath is 'a/b'; for a top-level 'c.txt' it is empty, and the file
            ' goes directly under the root.
            Dim entPath As String = GetEntryPath(entry.FullName)
            'Create folders if required
            If Not String.IsNullOrWhiteSpace(entPath) Then
                Dim skip As Boolean = False
                parent = UnPackFolder(root, rootPath, entPath, entry.FullName, cache, skip)
                ' A skipped folder path drops the whole entry, including its file.
                If skip Then Return
                parentPath = Me.Append(rootPath, entPath)
            End If
            'Create file if any
            If Not String.IsNullOrWhiteSpace(entry.Name) Then
                UnPackFile(entry, entPath, parent, parentPath)
            End If
        End Sub

        Private Sub UnPackFile(entry As IO.Compression.ZipArchiveEntry, entPath As String, parent As Resource, parentPath As String)
            'Check if name contains a '.' or is not empty
            If String.IsNullOrWhiteSpace(IO.Path.GetFileNameWithoutExtension(entry.Name)) Then
                Dim alert As TaskMessageDTO = CreateWarn("Skipping file '{0}' ...", entry.FullName)
                alert.AddWarn("The file must have a name.")
                AddMessage(alert)
                Return
            End If
            Dim ext As String = IO.Path.GetExtension(entry.Name)
            If String.IsNullOrWhiteSpace(ext) Then
                Dim alert As TaskMessageDTO = CreateWarn("Skipping file '{0}' ...", entry.FullName)
                alert.AddWarn("The file must have an extension.")
                AddMessage(alert)
                Return
            ElseIf ext.Length > 21 Then
                Dim alert As TaskMessageDTO = CreateWarn("Skipping file '{0}' ...", entry.FullName)
                alert.AddWarn("The file extension must be 20 characters or less.")
                AddMessage(alert)
                Return
            End If
            'Explicitly check to see if file name exists and is a folder
            Dim fld As Resource = Resource.LoadByName(parent, entry.Name)
            If fld Is Nothing Then
                'Create a new file under parent with same name
                fld = Resource.CreateFile(parent, entry.Name, Nothing)
                SetContent(fld, entry)
                fld.Persist()
            ElseIf fld.IsFolder Then
                Dim alert As TaskMessageDTO = CreateWarn("Skipping file '{0}' ...", entry.FullName)
                alert.AddWarn("A folder named '{0}' already exists at '{1}'.", fld.Name, parentPath)
                AddMessage(alert)
            Else
                ' Cancel throws CancelException, which UnPackResources catches to stop the
                ' remaining entries; Skip leaves the existing file unchanged.
                Select Case HandleDuplicateFile(fld.Name, entPath, parentPath)
                    Case FileAction.Cancel : Throw New CancelException()
                    Case FileAction.Overwrite : SetContent(fld, entry)
                    Case FileAction.Skip
                    Case Else : Throw New NotSupportedException()
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Walks entPath one segment at a time from the root, finding or creating each folder, and
        ''' returns the deepest one; it sets skip and returns Nothing when that path or an ancestor
        ''' is skipped.
        ''' </summary>
        Private Function UnPackFolder(root As Resource, rootPath As String, entPath As String, fullName As String, cache As Dictionary(Of String, Resource), ByRef skip As Boolean) As Resource
            'Paths use / instead of \
            Dim fld As Resource = Nothing
            'Check if folder already exists in cache
            If cache.TryGetValue(Me.Append(rootPath, entPath), fld) Then Return fld
            'Create any missing folders
            Dim parent As Resource = root
            Dim parentPath As String = rootPath
            Dim merge As Boolean = False
            ' With rootPath '/docs' and entPath 'a/b', parentPath becomes '/docs/a' then
            ' '/docs/a/b'; ppath keeps the previous level for messages.
            For Each p As String In entPath.Split("/"c)
                Dim ppath As String = parentPath
                parentPath = Me.Append(parentPath, p)
                'Check if parent path has been skipped
                If FoldersSkipped.Contains(parentPath) Then
                    skip = True : Return Nothing
                End If
                'Check if folder already exists in cache
                If cache.TryGetValue(parentPath, fld) Then
                    ' A cached merged folder carries the merge flag down, so existing folders
                    ' below it are merged without a prompt.
                    If FoldersMerged.Contains(parentPath) Then merge = True
                    parent = fld
                    Continue For
                End If
                fld = Resource.LoadByName(parent, p)
                If fld Is Nothing Then
                    'Create new folder
                    fld = Resource.CreateFolder(parent, p)
                    fld.Persist()
                    ' Recording the Id makes later lookups by name treat this folder as ours, not
                    ' as a clash.
                    FoldersCreated.Add(fld.Id)
                ElseIf Not FoldersCreated.Contains(fld.Id) Then
                    'Check if generated folder already exists
                    If Not fld.IsFolder Then
                        'Duplicate folder is file
                        Dim alert As TaskMessageDTO = CreateWarn("Skipping folder '{0}' ...", fullName)
                        alert.AddWarn("A file named '{0}' already exists at '{1}'.", fld.Name, ppath)
                        AddMessage(alert)
                        ' Recording the path makes later entries below it skip silently.
                        FoldersSkipped.Add(parentPath)
                        skip = True : Return Nothing
                    ElseIf merge Then
                        'Parent folder already merged
                        FoldersMerged.Add(parentPath)
                    ElseIf FoldersMerged.Contains(parentPath) Then
                        'Parent path has been merged
                        merge = True
                    Else
                        'Duplicate folder
                        Select Case HandleDuplicateFolder(fld.Name, GetEntryPath(entPath), ppath)
                            ' The prompt is raised only for the topmost existing folder on a path;
                            ' folders below a merged one pass through the merge flag or
                            ' FoldersMerged instead.
                            Case FolderAction.Cancel : Throw New CancelException()
                            Case FolderAction.Skip
                                FoldersSkipped.Add(parentPath)
                                skip = True : Return Nothing
                            Case FolderAction.Merge
                                FoldersMerged.Add(parentPath)
                                merge = True
                            Case Else : Throw New NotSupportedException()
                        End Select
                    End If
                End If
                ' Every resolved folder, whether created, merged or ours, is cached for the rest
                ' of the batch.
                cache(parentPath) = fld
                parent = fld
            Next
            Return parent
        End Function

        Private Function Append(path1 As String, path2 As String) As String
            ' Joining to the root '/' avoids a doubled slash: '/' and 'a' give '/a', while '/docs'
            ' and 'a' give '/docs/a'.
            If path1 = "/" Then Return path1 & path2
            Return path1 & "/" & path2
        End Function

        Private Function GetEntryPath(fullName As String) As String
            Dim par As String = IO.Path.GetDirectoryName(fullName)
            If String.IsNullOrWhiteSpace(par) Then Return String.Empty
            ' GetDirectoryName returns the folder part with the platform separator, which is
            ' rejoined with '/', so 'a/b/c.txt' gives 'a/b'.
            Return String.Join("/", par.Split(IO.Path.DirectorySeparatorChar))
        End Function

        Private Function HandleDuplicateFile(name As String, srcPath As String, dstPath As String) As FileAction
            ' DuplicateFileAction holds an answer marked to repeat; while it is Nothing, each
            ' clash asks the client.
            If DuplicateFileAction Is Nothing Then
                Dim alert As New TaskAlertDTO(TaskAlert.Code.DuplicateFile)
                alert.Tags("name") = name
                alert.Tags("sourcepath") = srcPath
                alert.Tags("targetpath") = dstPath
                'Pause to wait for reply
                CoreTransaction.Commit()
                Dim reply As TaskReplyDTO = RaiseAlert(alert, 60000)
                CoreTransaction.Begin()
                ' No reply within the 60000 limit raises TimeoutException, which UnPackResources
                ' reports as an error.
                If reply Is Nothing Then Throw New TimeoutException
                Dim act As FileAction = reply.Tags("action")
                ' With repeat set, the answer is stored and every later file clash in this task
                ' uses it without asking.
                If CBool(reply.Tags("repeat")) Then Me.DuplicateFileAction = act
                Return act
            Else
                Return DuplicateFileAction.Value
            End If
        End Function

        Private Function HandleDuplicateFolder(name As String, srcPath As String, dstPath As String) As FolderAction
            ' Same pattern as HandleDuplicateFile, with folder actions and a separately remembered
            ' answer.
            If DuplicateFolderAction Is Nothing Then
                Dim alert As New TaskAlertDTO(TaskAlert.Code.DuplicateFolder)
                alert.Tags("name") = name
                alert.Tags("sourcepath") = srcPath
                alert.Tags("targetpath") = dstPath
                'Pause to wait for reply
                CoreTransaction.Commit()
                Dim reply As TaskReplyDTO = RaiseAlert(alert, 60000)
                CoreTransaction.Begin()
                If reply Is Nothing Then Throw New TimeoutException
                Dim act As FolderAction = reply.Tags("action")
                If CBool(reply.Tags("repeat")) Then Me.DuplicateFolderAction = act
                Return act
            Else
                Return DuplicateFolderAction.Value
            End If
        End Function

        Private Function LoadRoot() As Resource
            'Is destination resource explicit
            If Not Request.RootID.HasValue Then Return Nothing
            Dim res As Resource = Resource.Load(Request.RootID.Value)
            If res Is Nothing Then Throw New Core.Resources.ResourceException(My.Resources.RESOURCE_DEST_NOT_FOUND)
            Return res
        End Function

        Private Function LoadRootPath() As String
            ' Without a RootID the root path is '/', the base for the path keys in the cache and
            ' the folder sets.
            If Not Request.RootID.HasValue Then Return "/"
            Using New DataSession
                Dim res As Resource = Resource.Load(Request.RootID.Value)
                If res Is Nothing Then Throw New Core.Resources.ResourceException(My.Resources.RESOURCE_DEST_NOT_FOUND)
                If Not res.IsFolder Then Throw New Core.Resources.ResourceException(My.Resources.RESOURCE_DEST_NOT_FOLDER)
                Return res.GetPath("/")
            End Using
        End Function

        Private Sub SetContent(file As Resource, entry As IO.Compression.ZipArchiveEntry)
            ' The entry stream is disposed once ReadFrom has read it.
            Using strm As IO.Stream = entry.Open
                file.ReadFrom(strm)
            End Using
        End Sub

    End Class

End Namespace
