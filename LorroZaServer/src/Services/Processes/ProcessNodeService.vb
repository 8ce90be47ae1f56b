' Translates a process tree of keys, stages and decisions between the domain objects and
' ProcessTreeNodeDTO for RPC callers. Add and Delete choose a per-level helper from the DTO's Type
' string, while Move chooses one from the NodeClass of the node loaded by SourceID. LoadTree walks
' a Process down to its decisions and builds a nested DTO tree. The Load helpers turn a missing
' object into an ObjectNotFound ServiceException, so the other methods never see Nothing from a
' load. Add does not call Validate, so names and icons are checked only where a caller invokes
' Validate.
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Tags
Imports LorroZa.Services.Processes

Namespace Services.Processes

    ''' <summary>
    ''' Implements RPC functions for <see cref="LorroZa.Core.Processes.Process"/> objects.
    ''' </summary>
    Friend NotInheritable Class ProcessNodeService

#Region " Functions "

        ''' <summary>
        ''' Only the exact strings "key", "stage" and "decision" are accepted, and the result is the
        ''' database Id of the new node. The "process" type that LoadTree puts on its root falls
        ''' into Case Else and is rejected.
        ''' </summary>
        Friend Shared Function Add(node As ProcessTreeNodeDTO) As Integer

            Select Case node.Type

                Case "key"

                    Return AddKey(node)

                Case "stage"

                    Return AddStage(node)

                Case "decision"

                    Return AddDecision(node)

                Case Else

                    Throw New ServiceException(ExceptionType.InvalidData, "Invalid node type: {0}", node.Type)

            End Select

        End Function

        ''' <summary>
        ''' Dispatches the same way as Add, but each helper finds the node through ObjectID rather
        ''' than ParentID.
        ''' </summary>
        Friend Shared Sub Delete(node As ProcessTreeNodeDTO)

            Select Case node.Type

                Case "key"

                    DeleteKey(node)

                Case "stage"

                    DeleteStage(node)

                Case "decision"

                    DeleteDecision(node)

                Case Else

                    Throw New ServiceException(ExceptionType.InvalidData, "Invalid node type: {0}", node.Type)

            End Select

        End Sub

        ''' <summary>
        ''' The root DTO is left with no ParentID and is given a fixed icon. Every DTO gets a new
        ''' Guid on each call, so IDs from two loads never match; ObjectID carries the stable
        ''' database Id.
        ''' </summary>
        Friend Shared Function LoadTree(src As Process) As ProcessTreeNodeDTO

            Dim dto As New ProcessTreeNodeDTO With {
                .ID = Guid.NewGuid(),
                .ObjectID = src.Id,
                .Icon = "GEARS.PNG",
                .Name = src.Name,
                .Type = "process"
            }
            dto.Nodes = New ProcessTreeNodeCollection

            ' Children are linked by the parent's database Id rather than its Guid. Key and stage
            ' DTOs get an empty Nodes collection even when they have no children, while decision
            ' DTOs never have Nodes set.
            For Each k As ProcessKey In src.ListKeys
                Dim kr As ProcessTreeNodeDTO = Convert(k, src.Id, "key")
                kr.Nodes = New ProcessTreeNodeCollection

                For Each s As ProcessStage In k.ListStages
                    Dim sr As ProcessTreeNodeDTO = Convert(s, k.Id, "stage")
                    sr.Nodes = New ProcessTreeNodeCollection

                    For Each d As ProcessDecision In s.ListDecisions
                        Dim dr As ProcessTreeNodeDTO = Convert(d, s.Id, "decision")
                        sr.Nodes.Add(dr)
                    Next

                    kr.Nodes.Add(sr)
                Next

                dto.Nodes.Add(kr)
            Next

            Return dto
        End Function

        ''' <summary>
        ''' The node is loaded through the generic ProcessNode loader because the request does not
        ''' say which level it belongs to. Any NodeClass other than "ProcessKey" or "ProcessStage"
        ''' takes the decision branch.
        ''' </summary>
        Friend Shared Sub Move(req As MoveRequest)

            Dim source As ProcessNode = LoadProcessNode(req.SourceID)

            Select Case source.NodeClass
                Case "ProcessKey"
                    MoveKey(DirectCast(source, ProcessKey), req)
                Case "ProcessStage"
                    MoveStage(DirectCast(source, ProcessStage), req)
                Case Else
                    MoveDecision(DirectCast(source, ProcessDecision), req)
            End Select

        End Sub

        ''' <summary>
        ''' Valiate the Process Tree Node. Throws a 
        ''' service exception if data is invalid.
        ''' </summary>
        ''' <param name="obj">Object to validate</param>
        Friend Shared Sub Validate(obj As ProcessTreeNodeDTO)

            ' A name made only of spaces counts as missing here, before any trimming.
            If String.IsNullOrWhiteSpace(obj.Name) Then
                Throw New ServiceException(
                    ExceptionType.RequiredDataMissing, My.Resources._NAME_REQUIRED)
            End If

            ' Trimming happens before the length check and is written back to the DTO, so a later
            ' Add stores the trimmed name. For example, " abc " is stored as "abc" and counts as 3
            ' characters.
            obj.Name = obj.Name.Trim

            ' The limit applies to the trimmed text: a 54-character value with two spaces at each
            ' end trims to 50 and passes, while 51 trimmed characters fail. The 50 is passed as
            ' the argument for the resource message.
            If obj.Name.Length > 50 Then
                Throw New ServiceException(
                    ExceptionType.DataTruncation, My.Resources._NAME_TOO_LONG,
                        50)
            End If

            ' The icon follows the same rules as the name: blank is missing, it is trimmed in
            ' place, and it is limited to 50 characters.
            If String.IsNullOrWhiteSpace(obj.Icon) Then
                Throw New ServiceException(
                    ExceptionType.RequiredDataMissing, My.Resources._ICON_REQUIRED)
            End If

            obj.Icon = obj.Icon.Trim

            If obj.Icon.Length > 50 Then
                Throw New ServiceException(
                    ExceptionType.DataTruncation, My.Resources._ICON_TOO_LONG,
                        50)
            End If

        End Sub

#End Region

#Region " Private "

        ''' <summary>
        ''' ParentID.Value throws if the DTO has no ParentID, so a new key needs a process Id. The
        ''' key is attached to the parent's Children before Persist runs, so the parent link is
        ''' already set when it is saved.
        ''' </summary>
        Private Shared Function AddKey(src As ProcessTreeNodeDTO) As Integer

            '   Convert DTO to Process Key 
            Dim parent As Process = LoadProcess(src.ParentID.Value)
            Dim node As New ProcessKey(src.Name, Nothing) With {
                .Icon = src.Icon
            }

            '   Add node to parent
            parent.Children.Add(node)

            '   Persist the new Process Key
            node.Persist()

            '   Return the new Process Key ID
            Return node.Id
        End Function

        ''' <summary>
        ''' Same sequence as AddKey, except that the parent is loaded as a ProcessKey, so a stage
        ''' can only be created under a key.
        ''' </summary>
        Private Shared Function AddStage(src As ProcessTreeNodeDTO) As Integer

            '   Convert DTO to Process Stage
            Dim parent As ProcessKey = LoadProcessKey(src.ParentID.Value)
            Dim node As New ProcessStage(src.Name, Nothing) With {
                .Icon = src.Icon
            }

            '   Add new Process Stage to parent
            parent.Children.Add(node)

            '   Persist the new Process Stage
            node.Persist()

            '   Return new Process Stage ID
            Return node.Id
        End Function

        ''' <summary>
        ''' The parent must be a stage, and a missing stage stops the call with ObjectNotFound
        ''' before any decision is created.
        ''' </summary>
        Private Shared Function AddDecision(src As ProcessTreeNodeDTO) As Integer

            '   Convert DTO to Process Decision
            Dim parent As ProcessStage = LoadProcessStage(src.ParentID.Value)
            Dim node As New ProcessDecision(src.Name, Nothing) With {
                .Icon = src.Icon
            }

            '   Add new Process Decision to parent.
            parent.Children.Add(node)

            '   Persist the new Process Decision.
            node.Persist()

            '   Return new Process Decision ID
            Return node.Id
        End Function

        ''' <summary>
        ''' Copies Id, Icon and Name from any node level and stamps the caller's type string, which
        ''' Add and Delete later match on. LoadTree always supplies a parent Id, even though the
        ''' parameter is nullable.
        ''' </summary>
        Private Shared Function Convert(ByVal src As ProcessNode,
                                        parentID As Integer?,
                                        type As String) As ProcessTreeNodeDTO

            Dim dto As New ProcessTreeNodeDTO With {
                .ID = Guid.NewGuid(),
                .ObjectID = src.Id,
                .ParentID = parentID,
                .Icon = src.Icon,
                .Name = src.Name,
                .Type = type
            }

            Return dto

        End Function

        ''' <summary>
        ''' Decision references are checked first, then entity references; the first nonzero count
        ''' goes into the message. For example, with DecisionCount 3 the exception carries 3,
        ''' EntityCount is never read, and nothing is deleted.
        ''' </summary>
        Private Shared Sub DeleteKey(src As ProcessTreeNodeDTO)

            Dim node As ProcessKey = LoadProcessKey(src.ObjectID)

            '   Do not allow deletion of Process Nodes that are referenced by other decisions.
            Dim refCount As Long = node.DecisionCount
            If refCount > 0 Then
                Throw New ServiceException(ExceptionType.ReferentialIntegrity,
                                           My.Resources.PROC_HAS_DECISION_REFS, refCount)
            End If

            Dim entityCount As Long = node.EntityCount
            If entityCount > 0 Then
                Throw New ServiceException(ExceptionType.ReferentialIntegrity,
                                           My.Resources.PROC_HAS_ENTITY_REFS, entityCount)
            End If

            node.Delete()

        End Sub

        ''' <summary>
        ''' A stage follows the same rules as a key: it is deleted only when both the decision count
        ''' and the entity count are zero.
        ''' </summary>
        Private Shared Sub DeleteStage(src As ProcessTreeNodeDTO)

            Dim node As ProcessStage = LoadProcessStage(src.ObjectID)
            Dim refCount As Long = node.DecisionCount    '   Count decisions that reference this process stage

            '   Do not allow deletion of Process Nodes that are referenced by other decisions.
            If refCount > 0 Then
                Throw New ServiceException(ExceptionType.ReferentialIntegrity,
                                           My.Resources.PROC_HAS_DECISION_REFS, refCount)
            End If

            Dim entityCount As Long = node.EntityCount
            If entityCount > 0 Then
                Throw New ServiceException(ExceptionType.ReferentialIntegrity,
                                           My.Resources.PROC_HAS_ENTITY_REFS, entityCount)
            End If

            node.Delete()

        End Sub

        ''' <summary>
        ''' A decision is deleted without any reference checks. Its entries are cleared from both
        ''' the tag and expression reference caches first, so neither cache keeps references from a
        ''' decision that no longer exists.
        ''' </summary>
        Private Shared Sub DeleteDecision(src As ProcessTreeNodeDTO)

            Dim node As ProcessDecision = LoadProcessDecision(src.ObjectID)

            '   Remove process decision references from cache.
            TagReferenceCache.Instance.ClearReferencesFromDecision(node.Id)
            ExpressionReferenceCache.Instance.ClearReferencesFromDecision(node.Id)
            node.Delete()

        End Sub

#Region " Drag / Drop "

        ''' <summary>
        ''' An Inside drop ignores TargetID and passes a null ProcessNode to MoveTo. Every other
        ''' drop type loads the target as a key.
        ''' </summary>
        Private Shared Sub MoveKey(source As ProcessKey,
                                   req As MoveRequest)

            If req.DropType = DropType.Inside Then
                source.MoveTo(DirectCast(Nothing, ProcessNode))
                Return
            End If

            Dim destination As ProcessKey = LoadProcessKey(req.TargetID)
            ' A non-inside drop makes the key a sibling of the target: a Before drop places it before
            ' the target, any other drop type after (MoveTo's True means after).
            source.MoveTo(destination, req.DropType <> DropType.Before)

        End Sub

        ''' <summary>
        ''' An Inside drop makes the stage a child of the target key. Otherwise the target must be a
        ''' stage, and the stage becomes its sibling; for example, After gives True, which places it
        ''' after the target.
        ''' </summary>
        Private Shared Sub MoveStage(source As ProcessStage,
                                     req As MoveRequest)

            If req.DropType = DropType.Inside Then
                Dim destination As ProcessKey = LoadProcessKey(req.TargetID)
                source.MoveTo(destination)
                Return
            End If

            Dim destination2 As ProcessStage = LoadProcessStage(req.TargetID)
            source.MoveTo(destination2, req.DropType <> DropType.Before)

        End Sub

        ''' <summary>
        ''' Works the same way one level down: an Inside drop targets a stage, and any other drop
        ''' type targets a sibling decision.
        ''' </summary>
        Private Shared Sub MoveDecision(source As ProcessDecision,
                                        req As MoveRequest)

            If req.DropType = DropType.Inside Then
                Dim destination As ProcessStage = LoadProcessStage(req.TargetID)
                source.MoveTo(destination)
                Return
            End If

            Dim destination2 As ProcessDecision = LoadProcessDecision(req.TargetID)
            source.MoveTo(destination2, req.DropType <> DropType.Before)

        End Sub

#End Region

#Region " Loaders "

        ''' <summary>
        ''' Each loader either returns a non-null object or throws ObjectNotFound. All of them
        ''' include the Id in the message except LoadProcessNode.
        ''' </summary>
        Private Shared Function LoadProcess(id As Integer) As Process
            Dim obj As Process = Process.Load(id)
            If obj Is Nothing Then
                Throw New ServiceException(ExceptionType.ObjectNotFound, "Process not found: {0}", id)
            End If
            Return obj
        End Function

        ''' <summary>
        ''' Used only by Move, when the node's level is not yet known.
        ''' </summary>
        Private Shared Function LoadProcessNode(id As Integer) As ProcessNode
            Dim obj As ProcessNode = ProcessNode.Load(id)
            If obj Is Nothing Then
                Throw New ServiceException(ExceptionType.ObjectNotFound, "Process node not found.")
            End If
            Return obj
        End Function

        Private Shared Function LoadProcessKey(id As Integer) As ProcessKey
            Dim obj As ProcessKey = ProcessKey.Load(id)
            If obj Is Nothing Then
                Throw New ServiceException(ExceptionType.ObjectNotFound, "Process Key not found: {0}", id)
            End If
            Return obj
        End Function

        Private Shared Function LoadProcessStage(id As Integer) As ProcessStage
            Dim obj As ProcessStage = ProcessStage.Load(id)
            If obj Is Nothing Then
                Throw New ServiceException(ExceptionType.ObjectNotFound, "Process Stage not found: {0}", id)
            End If
            Return obj
        End Function

        Private Shared Function LoadProcessDecision(id As Integer) As ProcessDecision
            Dim obj As ProcessDecision = ProcessDecision.Load(id)
            If obj Is Nothing Then
                Throw New ServiceException(ExceptionType.ObjectNotFound, "Process Decision not found: {0}", id)
            End If
            Return obj
        End Function

#End Region

#End Region

    End Class


End Namespace
