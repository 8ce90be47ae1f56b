' Deletes list-data rows for an entity as a background task. RunDelete passes the DeleteRequest as
' task state, and DeleteTask opens the session in which Delete runs. Delete validates the entity
' and the folder's form once, then removes each row in its own transaction, running the list-item
' delete rules before the record is deleted. A row that fails is left out of the count, marks the
' task failed and rebinds the session, and the loop moves on; a closing message reports how many
' rows were deleted.
Imports System.Security.Claims
Imports System.ServiceModel
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Data
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Services.ListData
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Forms
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules

Namespace Services.ListData
    Friend NotInheritable Class ListDataTask
        Inherits ServiceTask

        Private Sub New()
        End Sub

        Friend Shared Function RunDelete(req As DeleteRequest) As Guid
            Dim t As New ListDataTask()
            t.RunTask(AddressOf t.DeleteTask, req)
            Return t.Id
        End Function

        Private Sub DeleteTask(ByVal state As Object)
            Using s As New CoreSession()
                Delete(DirectCast(state, DeleteRequest))
            End Using
        End Sub

        Private Sub Delete(req As DeleteRequest)
            ' A null or empty row list ends the task without any steps or messages.
            If req.RowIds Is Nothing OrElse req.RowIds.Count = 0 Then
                Return
            End If

            ' GetEntity and GetExtension add their own error message before returning Nothing, so
            ' here the task just stops.
            Dim entity = GetEntity(req)
            If entity Is Nothing Then
                Return
            End If

            Dim ex = GetExtension(req)
            If ex Is Nothing Then
                Return
            End If

            AddSteps(req.RowIds.Count)

            Dim count As Integer = 0
            For Each rowId In req.RowIds
                SetAction("Processing Row {0} ...", rowId)

                Try
                    ' Each row has its own transaction, and count only grows when the row's delete
                    ' and the disposal of the transaction finish without an exception.
                    Using t As New CoreTransaction()
                        Delete(ex, entity, rowId)
                    End Using

                    count += 1
                Catch e As RollbackException
                    Failed = True

                    ' Rebind to discard the NHibernate session since we will rollback at a higher level.
                    SessionManager.RebindSession()
                Catch e As Exception
                    Log.Error("Delete failed!", e)
                    AddError(e.Message)

                    Failed = True

                    ' Rebind to discard the NHibernate session since we will rollback at a higher level.
                    SessionManager.RebindSession()
                End Try

                NextStep(1)
            Next

            ' For example, 5 requested rows with 3 deleted gives "deleted 3 of 5"; 0 and 5 use the
            ' other two wordings.
            If count = 0 Then
                AddInfo("Unable to delete any of the {0} list items.", req.RowIds.Count)
            ElseIf count = req.RowIds.Count Then
                AddInfo("Successfully deleted all {0} list items.", count)
            Else
                AddInfo("Successully deleted {0} of {1} list items.", count, req.RowIds.Count)
            End If
        End Sub

        Private Sub Delete(lex As Extension, ent As EntityBase, rowId As Integer)
            ' Rules run first; when they report errors, ExecRules throws and the record delete
            ' below is never reached.
            ExecRules(RuleEvent.ListItem.Delete, lex, ent, rowId)

            ' Now delete the target record.
            ExtensionDAO.Delete(lex, ent.Id, rowId)
        End Sub

        Private Function GetEntity(req As DeleteRequest) As EntityBase
            If Not req.EntityId.HasValue Then
                AddError("Entity ID not specified.")
                Return Nothing
            End If

            Using t As New CoreTransaction()
                Dim ent = EntityBase.Load(req.EntityId.Value)
                If ent Is Nothing Then
                    AddError("Entity '{0}' not found.", req.EntityId.Value)
                    Return Nothing
                ElseIf Not ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.Delete, Nothing) Then
                    AddError(My.Resources.Resources.LIST_DATA_DELETE_NOT_ALLOWED)
                    Return Nothing
                End If

                Return ent
            End Using
        End Function

        Private Function GetExtension(req As DeleteRequest) As Extension
            If Not req.FolderId.HasValue Then
                AddError("Folder ID not specified.")
                Return Nothing
            End If

            Using t As New CoreTransaction()
                Dim folder As ExplorerFolder = ExplorerFolder.Load(req.FolderId.Value)
                If folder Is Nothing Then
                    AddError("Folder '{0}' not found.", req.FolderId.Value)
                    Return Nothing
                End If

                ' TryCast yields Nothing for any form that is not a ListDataForm, and that case is
                ' reported as the first error below.
                Dim form As ListDataForm = TryCast(folder.Form, ListDataForm)
                If form Is Nothing Then
                    AddError("Not a List Data form.")
                    Return Nothing
                ElseIf form.Extension Is Nothing Then
                    AddError("List Data form has no Extension.")
                    Return Nothing
                ElseIf Not form.IsDeleteAllowed Then
                    AddError("List Data form does not allow delete.")
                    Return Nothing
                End If

                Return form.Extension
            End Using
        End Function

        Private Sub ExecRules(eventID As Guid, lex As Extension, ent As EntityBase, rowId As Integer)
            Dim rs = RuleSetCache.Instance.GetRuleSet(eventID)
            ' With no rule set registered for the event, the row is deleted without running any
            ' rules.
            If rs Is Nothing Then
                Return
            End If

            ' The context carries the entity ID, row ID and list extension so the rules can
            ' inspect the row being deleted.
            Dim context As EntityContext = New EntityContext(New EntityContextArgs(Me) With {.EntityID = ent.Id, .RowID = rowId, .ListExtension = lex})

            rs.Execute(context)

            If context.HasErrors Then
                Dim m = Me.CreateError("Cannot delete row {0}:", rowId)
                For Each e In context.Errors
                    m.AddError(e)
                Next
                Me.AddMessage(m)

                Throw New RollbackException()
            End If

            If context.HasAlerts Then
                Dim m = Me.CreateInfo("Alerts:")
                For Each a In context.Alerts
                    m.AddInfo(a)
                Next
                Me.AddMessage(m)
            End If

            ' Writes the rules' extension changes before ExtensionDAO deletes the row within the
            ' same transaction.
            ExtensionSession.GetCurrent.Flush()
        End Sub
    End Class
End Namespace
