' Runs one rule set against a batch of entities and reports progress and messages through the
' inherited task members. Run builds the task and passes RunTaskInternal to RunTask.
' RunTaskInternal first loads the rule set through GetRuleSet. It then opens a separate session
' and transaction for each entity ID, loads the entity and hands it to ExecuteRules. When rules
' report errors for one entity, ExecuteRules turns them into messages and a RollbackException,
' which marks the task failed while the loop moves on to the next entity.
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Rules
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules

Namespace Services.Rules
Friend NotInheritable Class BatchExecuteTask
    Inherits ServiceTask

    Private ReadOnly Request As BatchExecuteRequest

    Private Sub New(req As BatchExecuteRequest)
        Request = req
    End Sub

    Friend Shared Function Run(req As BatchExecuteRequest) As TaskDTO
        Dim task As New BatchExecuteTask(req)
        task.RunTask(AddressOf task.RunTaskInternal, Nothing)
        Return New TaskDTO(task.Id)
    End Function

#Region " Events "
    Private Sub RunTaskInternal(state As Object)
        ' A missing or empty ID list ends the task with a warning before any rule set is loaded or
        ' any step is counted.
        If Request.EntityIDs Is Nothing OrElse Request.EntityIDs.Count = 0 Then
            AddWarn("No entities selected.")
            Return
        End If

        Dim rules = GetRuleSet()
        ' GetRuleSet has already added a warning or error message whenever it returns Nothing.
        If rules Is Nothing Then Return

        ' There is one step per entity ID, and NextStep runs after failures too, so progress still
        ' reaches the total.
        AddSteps(Request.EntityIDs.Count)
        For Each ent As Integer In Request.EntityIDs
            Try
                Using New CoreSession()
                    Using New CoreTransaction()
                        Dim e As EntityBase = PersistableBase(Of EntityBase, Integer).Load(ent)
                        ' IDs that load to Nothing are skipped without a message.
                        If e IsNot Nothing Then ExecuteRules(rules, e)
                    End Using
                End Using
            Catch ex As RollbackException
                ' ExecuteRules added the error message before throwing, so only the failed flag is
                ' set here.
                Failed = True
            Catch ex As Exception
                AddError(ex.Message)
                Log.Error("ExecuteRules failed!", ex)
                Failed = True
            End Try

            NextStep()
        Next
    End Sub

    Private Sub ExecuteRules(rules As RuleSet, ent As EntityBase)
        AddInfo("Processing '{0}' ...", ent.Name)

        ' The context is bound to this task and to the current entity's Id, and the rules record
        ' their errors and alerts into it.
        Dim args As New EntityContextArgs(Me, True, True) With {.EntityID = ent.Id}
        Dim ctx As New EntityContext(args)
        rules.Execute(ctx)

        If ctx.HasErrors Then
            Dim msg = CreateError("Cannot reparent {0}:", ent.Name)
            For Each e In ctx.Errors
                msg.AddError(e)
            Next
            AddMessage(msg)
            ' The throw comes before Flush, so nothing is flushed for an entity whose rules
            ' reported errors.
            Throw New RollbackException()
        End If

        If ctx.HasAlerts Then
            Dim msg = CreateInfo("Alerts:")
            For Each e In ctx.Alerts
                msg.AddInfo(e)
            Next
            AddMessage(msg)
        End If

        ctx.Flush()
    End Sub

    Private Function GetRuleSet() As RuleSet
        Try
            Using New CoreSession()
                Using New CoreTransaction()
                    Dim rules = RuleSetCache.GetRuleSet(Request.ScriptID, Request.ScriptName)
                    If rules Is Nothing Then AddWarn("No rules to be executed.")
                    Return rules
                End Using
            End Using
        Catch ex As RuleException
            Dim msg = CreateError(ex.Message)
            ' Each tag of the exception becomes a "key = value" line under the error message.
            For Each pair In ex.Tags
                msg.AddError("{0} = {1}", pair.Key, pair.Value)
            Next
            AddMessage(msg)
        End Try

        Return Nothing
    End Function
#End Region
End Class

End Namespace
