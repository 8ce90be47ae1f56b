' Moves resources under a destination folder, or to the root, as a service task that asks the user
' how to handle name clashes. Move opens one session and transaction, validates the destination,
' and calls MoveResource for each source. MoveResource either reparents the resource or, when a
' same-named item exists at the destination, goes through ReplaceFile or ReplaceFolder.
' MergeFolder recurses back into MoveResource for each child. Top-level sources that move are
' collected and reported in the completed status.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Resources
Imports LorroZa.Services.Resources

Namespace Services.Resources
    Friend NotInheritable Class MoveTask
        Inherits ResourceTask

#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only a completed, non-failed status gets the "moved" tag, which lists the top-level
        ''' source IDs whose move returned True.
        ''' </summary>
        Protected Overrides Sub OnTaskStatus(ByVal status As TaskStatusDTO)
            If Not status.Complete OrElse status.Failed Then Return
            status.Tags("moved") = New GuidCollection(Moved)
        End Sub

#End Region

#Region " Execute Move "

        ''' <summary>
        ''' Counts every MoveResource call, including children reached through merges and calls that
        ''' end in a skip. It drives the 10-item commit batches and the progress log.
        ''' </summary>
        Private ItemCount As Integer
        Private ReadOnly Moved As New HashSet(Of Guid)

        Friend Shared Function Run(ByVal req As MoveRequest) As TaskDTO
            Dim task As New MoveTask
            task.RunTask(AddressOf task.Move, req)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub Move(ByVal state As Object)
            Dim req As MoveRequest = CType(state, MoveRequest)
            Dim sw1 As Stopwatch = Stopwatch.StartNew
            Dim sw2 As Stopwatch = Stopwatch.StartNew
            Try
                Using New CoreSession
                    Using New CoreTransaction
                        ' Runs before any step is added. A missing or non-folder destination
                        ' throws a ResourceException, which the last Catch rethrows.
                        ValidateDestination(req)
                        AddSteps(req.SourceIDs.Count)
                        For Each srcID As Guid In req.SourceIDs
                            If MoveResource(srcID, req.DestinationID, sw2, True) Then Moved.Add(srcID)
                            NextStep(1)
                        Next
                    End Using
                End Using
            Catch x As CancelException
                ' Cancel and timeout are logged rather than rethrown, so the summary lines below
                ' still run and sources moved before the stop stay in Moved.
                AddWarn("Operation cancelled by user.")
            Catch [as] As TimeoutException
                AddError("Operation aborted due to response timeout.")
            Catch
                Throw
            End Try
            AddInfo("Processed {0} item(s).", ItemCount)
            AddInfo("Elapsed Time: {0}", sw1.Elapsed.ToString("hh\:mm\:ss\.fff"))
        End Sub

        Private Function MoveResource(ByVal srcID As Guid, ByVal dstID As Guid?, ByVal sw As Stopwatch, ByVal isRoot As Boolean) As Boolean
            ' Before every 11th, 21st, ... call, the work so far is committed and a fresh session
            ' and transaction are started. For example, on entry with ItemCount 10 it commits,
            ' then ItemCount becomes 11.
            If ItemCount > 0 AndAlso ItemCount Mod 10 = 0 Then
                CoreTransaction.Commit()
                SessionManager.RebindSession()
                CoreTransaction.Begin()
            End If
            ItemCount += 1
            ' Progress is logged at most about every LOG_ELAPSED_MS (1250 ms). The stopwatch is
            ' shared across the whole recursion and restarted after each log.
            If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
                AddInfo("Processed {0} item(s) ...", ItemCount)
                sw.Restart()
            End If
            '---------------------------------------------------
            'Load Source
            '---------------------------------------------------
            Dim src As Resource = Resource.Load(srcID)
            If src Is Nothing Then Return False 'Already moved/deleted

            '---------------------------------------------------
            'Determine Source Path
            '---------------------------------------------------
            Dim src_path As String = src.GetPath(PATH_SEP)

            SetAction("Moving '{0}' ...", src_path)

            '---------------------------------------------------
            'Load Destination
            '---------------------------------------------------
            Dim dst As Resource = Nothing
            ' A dst of Nothing with path "/" stands for the root; ValidateDestination has already
            ' turned Guid.Empty into Nothing.
            Dim dst_path As String = PATH_SEP
            If dstID.HasValue Then
                dst = Resource.Load(dstID.Value)
                If dst Is Nothing Then
                    ' Only top-level moves report a missing destination. Inside a merge, the child
                    ' is skipped silently but still counts as a failure for MergeFolder.
                    If isRoot Then
                        Dim msg As TaskMessageDTO = CreateWarn("Skipping '{0}' ...", src_path)
                        msg.AddWarn("Destination not found.")
                        AddMessage(msg)
                    End If
                    Return False
                Else
                    dst_path = dst.GetPath(PATH_SEP)
                End If
            End If

            '---------------------------------------------------
            'Validate Move
            '---------------------------------------------------
            If isRoot AndAlso Not IsValidMove(src, src_path, dst, dst_path) Then Return False

            '---------------------------------------------------
            'Move Source -> Destination
            '---------------------------------------------------
            'Check for Duplicate By Name
            Dim [dup] As Resource = Resource.LoadByName(dst, src.Name)
            ' LoadByName looks for a same-named item under dst; when there is none, the move is
            ' just a change of Parent.
            If [dup] Is Nothing Then
                'Move, no duplicate
                src.Parent = dst
                Return True
            End If

            'Determine Parent of Source
            Dim parent_path As String = PATH_SEP
            ' This is the source's current parent, sent as the alerts' "sourcepath" tag; it stays
            ' "/" for a source at the root.
            If src.Parent IsNot Nothing Then
                parent_path = src.Parent.GetPath(PATH_SEP)
            End If

            '---------------------------------------------------
            'Handle Duplicate
            '---------------------------------------------------
            If src.IsFile Then
                Return ReplaceFile(src, src_path, parent_path, [dup], dst_path)
            Else
                Return ReplaceFolder(src, src_path, parent_path, [dup], dst_path, sw)
            End If
        End Function

#End Region

#Region " Files and Folders "

        Private Function ReplaceFile(ByVal src As Resource, ByVal srcPath As String, ByVal parentPath As String, _
                                     ByVal dup As Resource, ByVal dstPath As String) As Boolean
            ' A file never replaces a folder; the clash is reported and the file stays where it
            ' is.
            If dup.IsFolder Then
                Dim msg As TaskMessageDTO = CreateWarn("Skipping File '{0}' ...", srcPath)
                msg.AddWarn("A Folder named '{0}' already exists at '{1}'.", dup.Name, dstPath)
                AddMessage(msg)
                Return False
            End If
            Dim action As TaskReply.FileAction = HandleDuplicateFile(dup.Name, parentPath, dstPath)
            Select Case action
                Case TaskReply.FileAction.Cancel
                    Throw New CancelException
                Case TaskReply.FileAction.Skip
                    Return False
                Case TaskReply.FileAction.Replace
                    ' The source content is copied onto the existing file, then the source is
                    ' deleted. True marks the source as moved even though its ID no longer exists.
                    dup.SetContent(src.GetContent)
                    src.Delete()
                    Return True
                Case Else
                    Throw New NotSupportedException("Unknown TaskReply.")
            End Select
        End Function

        Private Function HandleDuplicateFile(ByVal name As String, ByVal parentPath As String, ByVal dstPath As String) As TaskReply.FileAction
            ' An answer cached from an earlier "repeat" reply settles every later file clash
            ' without asking.
            If DuplicateFileAction.HasValue Then
                Return DuplicateFileAction.Value
            End If
            Dim alert As New TaskAlertDTO(TaskAlert.Code.DuplicateFile)
            alert.Tags("name") = name
            alert.Tags("sourcepath") = parentPath
            alert.Tags("targetpath") = dstPath
            ' The transaction is committed before waiting up to 60000 ms for the reply, so it is
            ' not held open during the wait, and a new one is begun afterwards.
            CoreTransaction.Commit()
            Dim reply As TaskReplyDTO = RaiseAlert(alert, 60000)
            CoreTransaction.Begin()
            ' No reply within the wait raises a TimeoutException, which Move logs as an abort.
            If reply Is Nothing Then Throw New TimeoutException
            ' The reply tags carry the action as an integer enum value plus a repeat flag; when
            ' repeat is set, the answer is cached for the rest of the task.
            Dim action As TaskReply.FileAction = CType(CInt(reply.Tags("action")), TaskReply.FileAction)
            If CBool(reply.Tags("repeat")) Then DuplicateFileAction = action
            Return action
        End Function

        Private Function ReplaceFolder(ByVal src As Resource, ByVal srcPath As String, ByVal parentPath As String, _
                                       ByVal dup As Resource, ByVal dstPath As String, ByVal sw As Stopwatch) As Boolean
            ' A folder never merges into a file; this clash is reported by the folder's name.
            If dup.IsFile Then
                Dim msg As TaskMessageDTO = CreateWarn("Skipping Folder '{0}' ...", src.Name)
                msg.AddWarn("A File named '{0}' already exists at '{1}'.", dup.Name, dstPath)
                AddMessage(msg)
                Return False
            End If
            Dim action As TaskReply.FolderAction = HandleDuplicateFolder(dup.Name, parentPath, dstPath)
            Select Case action
                Case TaskReply.FolderAction.Cancel
                    Throw New CancelException
                Case TaskReply.FolderAction.Skip
                    Return False
                Case TaskReply.FolderAction.Merge
                    ' The merge result decides whether the source counts as moved.
                    Return MergeFolder(src, srcPath, dup.Id, sw)
                Case Else
                    Throw New NotSupportedException
            End Select
        End Function

        Private Function HandleDuplicateFolder(ByVal name As String, ByVal parentPath As String, ByVal dstPath As String) As TaskReply.FolderAction
            ' Uses the same caching, commit-wait-begin and timeout rules as HandleDuplicateFile,
            ' applied to folder clashes.
            If DuplicateFolderAction.HasValue Then
                Return DuplicateFolderAction.Value
            End If
            Dim msg As New TaskAlertDTO(TaskAlert.Code.DuplicateFolder)
            msg.Tags("name") = name
            msg.Tags("sourcepath") = parentPath
            msg.Tags("targetpath") = dstPath
            CoreTransaction.Commit()
            Dim reply As TaskReplyDTO = RaiseAlert(msg, 60000)
            CoreTransaction.Begin()
            If reply Is Nothing Then Throw New TimeoutException
            Dim action As TaskReply.FolderAction = CType(CInt(reply.Tags("action")), TaskReply.FolderAction)
            If CBool(reply.Tags("repeat")) Then DuplicateFolderAction = action
            Return action
        End Function

        Private Function MergeFolder(ByVal src As Resource, ByVal srcPath As String, ByVal dstID As Guid, ByVal sw As Stopwatch) As Boolean
            'Merge children
            Dim children As New List(Of Guid)(Resource.GetChildIDs(src.Id))
            If children.Count > 0 Then
                AddSteps(children.Count)
                Dim failed As Integer = 0
                For Each childID As Guid In children
                    ' Children go through with isRoot False, so they skip IsValidMove and get no
                    ' missing-destination warning. Every False result, a skip or a missing child
                    ' included, is counted.
                    If Not MoveResource(childID, dstID, sw, False) Then failed += 1
                    NextStep(1)
                Next
                ' Any failed child leaves the source folder in place and makes the merge return
                ' False.
                If failed > 0 Then Return False
            End If
            'Delete empty source folder
            src = Resource.Load(src.Id)
            If src IsNot Nothing Then src.Delete()
            Return True
        End Function

#End Region

#Region " Check Valid Move "

        Private Function IsValidMove(ByVal src As Resource, ByVal srcPath As String, ByVal dst As Resource, ByVal dstPath As String) As Boolean
            'Check if already at destination
            If src.IsChildOf(dst) Then
                Dim msg As TaskMessageDTO = CreateWarn("Skipping '{0}' ...", srcPath)
                msg.AddWarn("Already a child of '{0}'.", dstPath)
                AddMessage(msg)
                Return False
            End If
            'Special Checks if Source is Folder
            If src.IsFolder Then
                'Check if moving itself to destination
                If dst IsNot Nothing AndAlso dst.Id = src.Id Then
                    ' Moving a folder into itself is refused; this check and the next apply only
                    ' to folders.
                    Dim msg As TaskMessageDTO = CreateWarn("Skipping '{0}' ...", srcPath)
                    msg.AddWarn("The destination folder is the same as the source folder.")
                    AddMessage(msg)
                    Return False
                End If
                'Check if moving parent to child
                If src.IsAncestorOf(dst) Then
                    ' Moving a folder into its own subtree is refused, since the folder would then
                    ' become its own ancestor.
                    Dim msg As TaskMessageDTO = CreateWarn("Skipping '{0}' ...", srcPath)
                    msg.AddWarn("The destination folder is a subfolder of the source folder.")
                    AddMessage(msg)
                    Return False
                End If
            End If
            'Valid Move
            Return True
        End Function

#End Region

#Region " Validate Move Request "

        Private Sub ValidateDestination(ByVal req As MoveRequest)
            If req.DestinationID Is Nothing Then Return
            'Root Destination
            If req.DestinationID = Guid.Empty Then
                ' Guid.Empty is normalised to Nothing, so later code only tests HasValue for the
                ' root case.
                req.DestinationID = Nothing
                Return
            End If
            'Destination Folder
            Dim [dest] As Resource = Resource.Load(CType(req.DestinationID, Guid))
            If [dest] Is Nothing Then
                Throw New ResourceException(My.Resources.RESOURCE_DEST_NOT_FOUND)
            End If
            If Not [dest].IsFolder Then
                Throw New ResourceException(My.Resources.RESOURCE_DEST_NOT_FOLDER)
            End If
        End Sub

#End Region

    End Class
End Namespace
