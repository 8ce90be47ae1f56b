' Permanently removes entities as a background task. If the request lists no ids, it purges every
' id currently in the recycle bin. Each entity is handled in its own transaction: references are
' cleared by a stored procedure, then components are deleted depth first, then the entity itself.
' Foreign key and unique constraint violations become warnings and any other exception becomes an
' error. The session is rebound after each failure so the later ids still run.
Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Services
Imports Svc = LorroZa.Services.RecycleBin
Imports NHibernate

Namespace Services.RecycleBin


    Friend NotInheritable Class PurgeTask
        Inherits RecycleBinTask

        Private ReadOnly Request As Svc.PurgeRequest

        Private Sub New(req As Svc.PurgeRequest)
            Request = req
        End Sub

        Friend Shared Function Run(req As Svc.PurgeRequest) As Sydatra.Services.Tasks.TaskDTO
            Dim task = New PurgeTask(req)
            ' The request is passed as state, but DoWork reads the Request field instead.
            task.RunTask(AddressOf task.DoWork, req)
            Return New Sydatra.Services.Tasks.TaskDTO(task.Id)
        End Function

        Private Sub DoWork(state As Object)
            Using New CoreSession()
                PurgeEntities()
            End Using
        End Sub

        Private Sub PurgeEntities()

            'Be sure we have something to do ..
            Using New CoreTransaction()
                ' A missing or empty list means "empty the whole recycle bin". The request's list
                ' is replaced so the loop below uses the loaded ids.
                If Request.EntityIds Is Nothing OrElse Request.EntityIds.Count = 0 Then
                    Request.EntityIds = EntityBase.GetRecycleBinIDs().ToList()
                    If Request.EntityIds.Count = 0 Then
                        AddWarn(My.Resources.Resources.RECYCLE_BIN_EMPTY)
                        ' Exit Sub inside Using still disposes the transaction before returning.
                        Exit Sub
                    End If
                End If
                ' The step count is taken after the list may have been filled from the recycle
                ' bin.
                AddSteps(Request.EntityIds.Count)
            End Using

            For Each entId As Integer In Request.EntityIds
                ' Declared outside Try so the handlers can name the entity. It stays Nothing if
                ' Load throws or returns Nothing.
                Dim entName As String = Nothing
                Try
                    'Remove if no foreign key violations ...
                    Using New CoreTransaction()
                        Dim ent As EntityBase = EntityBase.Load(entId)
                        If ent IsNot Nothing Then
                            entName = ent.Name
                            If ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Basic.Entity.Delete, Nothing) Then
                                ' References are cleared before the delete, in the same
                                ' transaction. RemoveActiveReferences decides whether references
                                ' from active entities are removed too.
                                RemoveReferences(entId, Sydatra.Core.Security.CurrentUser.GetName(), Request.RemoveActiveReferences)
                                PurgeEntity(ent)
                            Else
                                AddError(My.Resources.Resources.RECYCLE_BIN_CANNOT_PURGE, entName)
                            End If
                        End If
                    End Using

                Catch ex As ForeignKeyException
                    ' These constraint cases are expected outcomes, so they are logged only at
                    ' debug level and shown to the user as warnings.
                    If Log.IsDebugEnabled Then Log.Warn("Purge failed!", ex)
                    AddWarn(My.Resources.Resources.RECYCLE_BIN_FOREIGN_KEY, entName)
                    SessionManager.RebindSession()
                Catch ex As UniqueConstraintException
                    If Log.IsDebugEnabled Then Log.Warn("Purge failed!", ex)
                    AddWarn(My.Resources.Resources.RECYCLE_BIN_UNIQUE_CONSTRAINT, entName)
                    SessionManager.RebindSession()
                Catch ex As Exception
                    Log.Error("Purge failed!", ex)
                    AddError(ex.Message)
                    AddError(My.Resources.Resources.RECYCLE_BIN_CANNOT_PURGE, entName)
                    SessionManager.RebindSession()
                End Try

                NextStep(1)
            Next

        End Sub

        Private Sub PurgeEntity(ent As EntityBase)
            ' ToList takes a snapshot, so deleting a child does not alter the collection being
            ' enumerated. Components are deleted before their owner.
            For Each child In ent.Components.ToList()
                PurgeEntity(child)
            Next
            SetAction("Processing '{0}' ...", ent.Name)
            ent.Delete()
        End Sub

        ''' <summary>
        ''' Runs dbo.RemoveEntityReferences with named parameters. recycleBinOnly is the inverse of
        ''' activeRefs, so activeRefs=True sends recycleBinOnly=False. The audit flag follows
        ''' whether the audit engine is enabled.
        ''' </summary>
        Private Shared Sub RemoveReferences(entId As Integer, changedBy As String, activeRefs As Boolean)
            Dim sb As New System.Text.StringBuilder()
            sb.Append("EXEC [dbo].[RemoveEntityReferences] ")
            sb.Append("@entId=:ent, ")
            sb.Append("@changedBy=:chby, ")
            sb.Append("@recycleBinOnly=:rbo, ")
            sb.Append("@audit=:audit")
            Dim cmd As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)
            cmd.SetInt32("ent", entId)
            cmd.SetString("chby", changedBy)
            cmd.SetBoolean("rbo", Not activeRefs)
            cmd.SetBoolean("audit", Sydatra.Data.Audit.AuditEngine.IsEnabled)
            cmd.Execute()
        End Sub

    End Class

End Namespace
