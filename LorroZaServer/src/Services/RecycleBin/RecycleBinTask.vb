' Shared base for the recycle-bin tasks. ExecRules runs the rule set registered for an event
' against one entity and turns the results into task messages. Rule errors raise
' RollbackException, which each subclass catches per entity so the loop goes on with the next id.
' Alerts are only reported and do not stop the work.
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules
Imports Svc = LorroZa.Services.RecycleBin

Namespace Services.RecycleBin


    Friend MustInherit Class RecycleBinTask
        Inherits Sydatra.Server.Services.Tasks.ServiceTask

        ''' <summary>
        ''' Does nothing when no rule set exists for the event. fmt receives the entity name as {0}
        ''' and the type name as {1}.
        ''' </summary>
        Protected Sub ExecRules(eventID As Guid, ent As EntityBase, fmt As String)
            Dim ruleSet As Sydatra.Rules.RuleSet
            ruleSet = RuleSetCache.Instance.GetRuleSet(eventID)
            If ruleSet IsNot Nothing Then
                Dim args As New EntityContextArgs(Me, True, True)
                args.EntityID = ent.Id
                Dim ctx As New EntityContext(args)
                ruleSet.Execute(ctx)
                If ctx.HasErrors Then
                    Dim msg As Sydatra.Services.Tasks.TaskMessageDTO = CreateError(fmt, ent.Name, ent.Type.Name)
                    For Each err As String In ctx.Errors
                        msg.AddError(err)
                    Next
                    AddMessage(msg)
                    ' The message is added before the throw, so callers catch RollbackException
                    ' without logging again. In that case ctx.Flush is never reached.
                    Throw New RollbackException()
                End If
                If ctx.HasAlerts Then
                    Dim msg As Sydatra.Services.Tasks.TaskMessageDTO = CreateInfo("Alerts:")
                    For Each alert As String In ctx.Alerts
                        msg.AddInfo(alert)
                    Next
                    AddMessage(msg)
                End If
                ' Flush runs only for rule runs that produced no errors.
                ctx.Flush()
            End If
        End Sub

    End Class

End Namespace
