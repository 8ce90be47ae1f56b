' Moves the requested entities into the recycle bin as a background task and publishes the ids it
' marked deleted once the task finishes. Run creates the task and hands DoWork to RunTask, and
' DoWork opens a session for DeleteEntities. DeleteEntities loads each id in its own transaction,
' and DeleteEntity checks rights before ChangeStatus sets the status, runs the delete rules and
' cascades to components. The Deleted list is filled during the loop and read only by
' OnTaskStatus. After an exception the session is rebound, so the remaining ids are still
' processed.
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Services
Imports LorroZa.Services.Rules
Imports Svc = LorroZa.Services.RecycleBin

Namespace Services.RecycleBin


    Friend NotInheritable Class DeleteTask
        Inherits RecycleBinTask

        Private ReadOnly Request As Svc.DeleteRequest
        ''' <summary>
        ''' Ids marked Deleted during this run, in processing order. Added only after ChangeStatus
        ''' returns without throwing.
        ''' </summary>
        Private ReadOnly Deleted As New List(Of Integer)

        Private Sub New(req As Svc.DeleteRequest)
            Request = req
        End Sub

        Protected Overrides Sub OnTaskStatus(status As Sydatra.Services.Tasks.TaskStatusDTO)
            ' A single failed entity sets Failed, and then no "deleted" tag is written at all, not
            ' even for ids processed before the failure.
            If status.Complete AndAlso Not Failed Then
                status.Tags("deleted") = ToJSON(Deleted)
            End If
        End Sub

        Friend Shared Function Run(req As Svc.DeleteRequest) As Sydatra.Services.Tasks.TaskDTO
            Dim task = New DeleteTask(req)
            ' No state object is passed because DoWork reads the Request field directly.
            task.RunTask(AddressOf task.DoWork, Nothing)
            Return New Sydatra.Services.Tasks.TaskDTO(task.Id)
        End Function

        Private Sub DoWork(state As Object)
            Using New CoreSession()
                DeleteEntities()
            End Using
        End Sub

        Private Sub DeleteEntities()

            If (Request.EntityIds IsNot Nothing) AndAlso (Request.EntityIds.Count > 0) Then

                ' Adds one progress step per requested id. NextStep(1) runs after every iteration,
                ' including failed ones, so progress always reaches the total.
                AddSteps(Request.EntityIds.Count)
                ' Counts entities refused for lack of rights. For example, 5 ids of which 2 lack
                ' permission produce one error reporting 2. Ids that load as Nothing or that throw
                ' are not counted.
                Dim cntr As Integer = 0

                For Each entId As Integer In Request.EntityIds

                    Try
                        ' Each entity gets its own transaction, so an exception only ends the work
                        ' on the current id.
                        Using New CoreTransaction()

                            Dim ent As EntityBase = EntityBase.Load(entId)
                            If ent IsNot Nothing Then
                                SetAction("Processing '{0}' ...", ent.Name)
                                ' DeleteEntity returns False only when the permission check fails.
                                ' Rule errors and other failures arrive as exceptions instead.
                                If Not DeleteEntity(ent) Then cntr += 1
                            End If

                        End Using

                    Catch ex As RollbackException
                        ' ExecRules has already added the rule error messages before throwing, so
                        ' this handler only flags the failure and rebinds.
                        Failed = True
                        ' Rebinding gives the next iteration a fresh session after the failed
                        ' transaction.
                        SessionManager.RebindSession()
                    Catch ex As Exception
                        Log.Error("Delete failed!", ex)
                        AddError(ex.Message)
                        Failed = True
                        SessionManager.RebindSession()
                    End Try

                    NextStep(1)

                Next

                If cntr > 0 Then
                    AddError(My.Resources.Resources.RECYCLE_BIN_DELETE_NOT_ALLOWED, cntr)
                End If

            End If

        End Sub

        Private Function DeleteEntity(ent As EntityBase) As Boolean
            Dim parent As EntityBase = ent.GetParent()
            ' CheckStatus may fail the task when the parent is inactive or already in the recycle
            ' bin. A Nothing parent passes the check.
            CheckStatus(parent)
            ' A file needs Write rights on its parent entity. Any other entity needs Delete rights
            ' on itself.
            If String.Equals(ent.Type.CustomId, "sys.file") Then
                'File is a component of an entity - check entity 'Update' rights against parent entity
                If parent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Basic.Entity.Write, Nothing) Then
                    ChangeStatus(ent, EntityStatus.Deleted)
                    Deleted.Add(ent.Id)
                    Return True
                End If
            Else
                'Entity is not a file - check entity 'Delete' rights
                If ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Basic.Entity.Delete, Nothing) Then
                    ChangeStatus(ent, EntityStatus.Deleted)
                    Deleted.Add(ent.Id)
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Entities already in the recycle bin are left untouched, so their rules do not run a
        ''' second time. The status is set before the rules run, so the rules see the new status.
        ''' </summary>
        Private Sub ChangeStatus(ent As EntityBase, status As EntityStatus)
            If Not ent.InRecycleBin Then
                ent.Status = status
                If String.Equals(ent.Type.CustomId, "sys.file") Then
                    ExecRules(RuleEvent.File.Delete, ent, My.Resources.Resources.RECYCLE_BIN_CANNOT_DELETE)
                Else
                    ExecRules(RuleEvent.Entity.Delete, ent, My.Resources.Resources.RECYCLE_BIN_CANNOT_DELETE)
                    ' Only non-file entities cascade, and their components become Purged rather
                    ' than Deleted.
                    For Each child In ent.Components
                        ChangeStatus(child, EntityStatus.Purged)
                    Next
                End If
            End If
        End Sub

        Private Sub CheckStatus(ent As EntityBase)
            If ent IsNot Nothing AndAlso Not ent.IsActive Then
                If ent.InActive Then
                    FailTask("{0} is not active.", ent.Name)
                Else
                    FailTask("{0} is in the Recycle Bin.", ent.Name)
                End If
            End If
        End Sub

    End Class

End Namespace
