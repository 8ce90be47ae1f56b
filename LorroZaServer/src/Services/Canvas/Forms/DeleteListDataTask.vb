' Deletes a batch of list-data rows as a service task. Run starts DoWork through RunTask and
' returns a TaskDTO carrying the task id. DoWork opens a session, checks the entity and the
' folder's list form once, then deletes each row in its own transaction after running the
' list-item delete rules. A failed row marks the task failed, rebinds the session and moves on to
' the next row, and a closing summary reports how many rows succeeded.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Rules
Imports LorroZa.Services
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Rules

Namespace Services.Canvas.Forms
Friend NotInheritable Class DeleteListDataTask
    Inherits ServiceTask

    Private ReadOnly Request As DeleteListDataRequest

    Private Sub New(req As DeleteListDataRequest)
        Me.Request = req
    End Sub

    Friend Shared Function Run(req As DeleteListDataRequest) As TaskDTO
        Dim task As New DeleteListDataTask(req)
        task.RunTask(AddressOf task.DoWork, Nothing)
        Return New TaskDTO(task.Id)
    End Function

    Private Sub DoWork(state As Object)
        Using New CoreSession
            Me.DeleteListData()
        End Using
    End Sub

    Private Sub DeleteListData()
        ' A null or empty row list ends with a warning, not a failure.
        If Request.RowIDs Is Nothing OrElse Request.RowIDs.Count = 0 Then
            Me.AddWarn("No rows selected.")
            Exit Sub
        End If

        ' Both lookups run before the step count is set, so validation problems surface before any
        ' row is processed.
        Dim ent As EntityBase = GetEntity()
        Dim lex As Extension = GetExtension()

        ' One step per requested row; NextStep runs after every row whether it succeeded or not,
        ' so progress reaches the total.
        Me.AddSteps(Request.RowIDs.Count)

        Dim success As Integer = 0

        For Each rowID As Integer In Request.RowIDs
            Me.SetAction("Processing Row {0} ...", rowID)
            Try
                ' Each row gets its own CoreTransaction, so a failure is confined to that row's
                ' transaction.
                Using New CoreTransaction
                    Delete(lex, ent, rowID)
                End Using
                success += 1
            Catch ex As RollbackException
                Me.Failed = True
                ' The session is rebound after either kind of failure before the next row is
                ' tried.
                SessionManager.RebindSession()
            Catch ex As Exception
                Log.Error("Delete failed!", ex)
                Me.AddError(ex.Message)
                Me.Failed = True
                SessionManager.RebindSession()
            End Try
            Me.NextStep(1)
        Next

        ' With 5 rows and 3 successes the last branch reports 3 of 5, while 0 or 5 successes take
        ' the first two branches.
        If success = 0 Then
            Me.AddInfo("Unable to delete any of the {0} list items.", Request.RowIDs.Count)
        ElseIf success = Request.RowIDs.Count Then
            Me.AddInfo("Successfully deleted all {0} list items.", success)
        Else
            Me.AddInfo("Successully deleted {0} of {1} list items.", success, Request.RowIDs.Count)
        End If
    End Sub

    Private Sub Delete(lex As Extension, ent As EntityBase, rowID As Integer)
        ' Rules run before the row is removed; if they report errors ExecRules throws and the DAO
        ' delete is skipped.
        ExecRules(RuleEvent.ListItem.Delete, lex, ent, rowID)
        ExtensionDAO.Delete(lex, ent.Id, rowID)
    End Sub

#Region " Get "

    Private Function GetEntity() As EntityBase
        If Not Request.EntityID.HasValue Then Me.FailTask("Entity ID not specified.")

        Dim ent As EntityBase
        Using New CoreTransaction
            ent = PersistableBase(Of EntityBase, Integer).Load(Request.EntityID.Value)
            If ent Is Nothing Then Me.FailTask("Entity not found.")
            ' An inactive entity is rejected with one of two messages: "not active" when InActive
            ' is set, otherwise "in the Recycle Bin".
            If Not ent.IsActive Then
                If ent.InActive Then
                    Me.FailTask("{0} is not active.", ent.Name)
                Else
                    Me.FailTask("{0} is in the Recycle Bin.", ent.Name)
                End If
            End If
            ' The entity's ACL must also grant the DeleteListItem permission.
            If Not ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.DeleteListItem, Nothing) Then Me.FailTask(My.Resources.LIST_DATA_DELETE_NOT_ALLOWED)
        End Using

        Return ent
    End Function

    Private Function GetExtension() As Extension
        If Not Request.FolderID.HasValue Then Me.FailTask("Folder ID not specified.")

        Dim lex As Extension
        Using New CoreTransaction
            Dim folder As ExplorerFolder = PersistableBase(Of ExplorerFolder, Integer).Load(Request.FolderID.Value)
            If folder Is Nothing Then Me.FailTask("Folder not found.")

            Dim lf As ListDataForm
            ' TryCast gives Nothing for any other form type, which the next check reports.
            lf = TryCast(folder.Form, ListDataForm)

            If lf Is Nothing Then Me.FailTask("Folder is not a List Data form.")
            If lf.Extension Is Nothing Then Me.FailTask("List Data form has no Extension.")
            If Not lf.IsDeleteAllowed Then FailTask("Deleting list items is not allowed on this form.")
            lex = lf.Extension
        End Using

        Return lex
    End Function

#End Region

#Region " Rules "

    Private Sub ExecRules(eventID As Guid, lex As Extension, ent As EntityBase, rowID As Integer)
        Dim rs As Sydatra.Rules.RuleSet = RuleSetCache.Instance.GetRuleSet(eventID)
        ' With no rule set for this event, the row is deleted without rule checks.
        If rs IsNot Nothing Then
            Dim cArgs As New EntityContextArgs(Me, True, True) With {
                .EntityID = ent.Id, .RowID = rowID, .ListExtension = lex
            }

            Dim context As New EntityContext(cArgs)
            rs.Execute(context)
            If context.HasErrors Then
                Dim msg As TaskMessageDTO = Me.CreateError("Cannot delete row {0}:", rowID)
                For Each err As String In context.Errors
                    msg.AddError(err)
                Next
                Me.AddMessage(msg)
                ' Throwing after the message is added makes DeleteListData count the row as failed
                ' without a second error message.
                Throw New RollbackException
            End If

            If context.HasAlerts Then
                Dim msg As TaskMessageDTO = Me.CreateInfo("Alerts:")
                For Each alert As String In context.Alerts
                    msg.AddInfo(alert)
                Next
                Me.AddMessage(msg)
            End If

            ' Flush runs only when the rules raised no errors, since the error path throws first.
            context.Flush()
        End If
    End Sub

#End Region

End Class
End Namespace
