' Brings entities back from the recycle bin as a background task, one transaction per id.
' Restoring requires Delete rights on the entity itself. Refused entities are counted and reported
' once at the end. The new status depends on the parent, and RestoreTask's ChangeStatus runs the
' restore rules and applies the same status to components.
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Services
Imports LorroZa.Services.Rules
Imports Svc = LorroZa.Services.RecycleBin

Namespace Services.RecycleBin


    Friend NotInheritable Class RestoreTask
        Inherits RecycleBinTask

        Private ReadOnly Request As Svc.RestoreRequest

        Private Sub New(req As Svc.RestoreRequest)
            Request = req
        End Sub

        Friend Shared Function Run(req As Svc.RestoreRequest) As Sydatra.Services.Tasks.TaskDTO
            Dim task = New RestoreTask(req)
            ' The request is passed as state, but DoWork reads the Request field.
            task.RunTask(AddressOf task.DoWork, req)
            Return New Sydatra.Services.Tasks.TaskDTO(task.Id)
        End Function

        Private Sub DoWork(state As Object)
            Using New CoreSession()
                RestoreEntities()
            End Using
        End Sub

        Private Sub RestoreEntities()

            If (Request.EntityIds IsNot Nothing) AndAlso (Request.EntityIds.Count > 0) Then

                AddSteps(Request.EntityIds.Count)
                Dim cntr As Integer = 0

                For Each entId As Integer In Request.EntityIds

                    'Restore if user has access and all ancestors can be restored ...
                    Try

                        Using New CoreTransaction()
                            Dim ent As EntityBase = EntityBase.Load(entId)
                            If ent IsNot Nothing Then
                                SetAction("Processing '{0}' ...", ent.Name)
                                ' Restore uses the same Delete permission that deleting a non-file
                                ' entity requires.
                                If ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Basic.Entity.Delete, Nothing) Then
                                    RestoreEntity(ent)
                                Else
                                    cntr += 1
                                End If
                            End If
                        End Using

                    Catch ex As RollbackException
                        ' Unlike the delete task, no Failed flag is set here. The rule errors were
                        ' already recorded as messages by ExecRules.
                        SessionManager.RebindSession()
                    Catch ex As Exception
                        Log.Error("Restore failed!", ex)
                        AddError(ex.Message)
                        SessionManager.RebindSession()
                    End Try

                    NextStep(1)

                Next

                If cntr > 0 Then
                    AddError(My.Resources.Resources.RECYCLE_BIN_RESTORE_NOT_ALLOWED, cntr)
                End If

            End If

        End Sub

        Private Sub RestoreEntity(ent As EntityBase)
            If Not ent.HasParent() Then
                ChangeStatus(ent, EntityStatus.Active)
            Else
                ' An Active parent yields Active, and an inactive parent yields ParentInactive. A
                ' parent with any other status, such as Deleted, leaves the entity unchanged.
                Select Case ent.GetParent().Status
                    Case EntityStatus.Active
                        ChangeStatus(ent, EntityStatus.Active)
                    Case EntityStatus.Inactive, EntityStatus.ParentInactive
                        ChangeStatus(ent, EntityStatus.ParentInactive)
                    Case Else
                        'Do nothing
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Unlike the delete version, there is no InRecycleBin check, and components receive the
        ''' same status as their owner, including components that were Purged. Files do not cascade.
        ''' </summary>
        Private Sub ChangeStatus(ent As EntityBase, status As EntityStatus)
            ent.Status = status
            If String.Equals(ent.Type.CustomId, "sys.file") Then
                ExecRules(RuleEvent.File.Restore, ent, My.Resources.Resources.RECYCLE_BIN_CANNOT_RESTORE)
            Else
                ExecRules(RuleEvent.Entity.Restore, ent, My.Resources.Resources.RECYCLE_BIN_CANNOT_RESTORE)
                For Each child As EntityBase In ent.Components
                    ChangeStatus(child, status)
                Next
            End If
        End Sub

    End Class

End Namespace
