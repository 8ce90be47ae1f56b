' Runs a rule script against one entity row as a background task and reports the outcome as a JSON
' response on the task status. Run starts ExecuteProc and returns only the task id. ExecuteProc
' opens a data session, resolves the rule set and hands it to ExecuteRules, which fills the shared
' Response field. Rule errors and requested rollbacks surface as exceptions that ExecuteProc turns
' into a failed task, and OnTaskStatus serializes Response once the task is complete or failed.
Imports System.Collections.Generic

Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks

Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Rules

Namespace Services.Rules

    Friend NotInheritable Class ExecuteTask
        Inherits ServiceTask

#Region " Declarations "

        Private ReadOnly Request As ExecuteRequest
        ''' <summary>
        ''' Written by ExecuteRules and read by OnTaskStatus; fields not set stay at their defaults,
        ''' for example when no rule set is found.
        ''' </summary>
        Private ReadOnly Response As New ScriptResponse()

#End Region ' Declarations

#Region " Constructors "

        Private Sub New(req As ExecuteRequest)
            Request = req
        End Sub

#End Region ' Constructors

#Region " Methods "

        Friend Shared Function Run(req As ExecuteRequest) As TaskDTO
            Dim task As New ExecuteTask(req)
            task.RunTask(AddressOf task.ExecuteProc, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
            If status.Complete OrElse status.Failed Then
                status.Tags("response") = ToJSON(Response)
            End If
        End Sub

        Private Sub ExecuteProc(taskState As Object)
            Try
                Using session As New DataSession()
                    Dim rules As RuleSet = GetRuleSet()
                    ' A missing rule set ends the task without marking it failed, so the response
                    ' stays empty.
                    If rules Is Nothing Then
                        Return
                    End If
                    ExecuteRules(rules)
                End Using
            Catch ex As RuleException
                ' Each rule exception tag becomes an extra "key = value" line on a single error
                ' message.
                Dim error1 As TaskMessageDTO = CreateError(ex.Message)
                For Each pair As KeyValuePair(Of String, Object) In ex.Tags
                    error1.AddError("{0} = {1}", pair.Key, pair.Value)
                Next
                AddMessage(error1)
                Failed = True
            Catch ex As RollbackException
                ' On the error path ExecuteRules has already added the messages; a prompt rollback
                ' adds none.
                Failed = True
            End Try
        End Sub

        Private Sub ExecuteRules(rules As RuleSet)
            Dim args As New EntityContextArgs(Me, False, False) With {
                .EntityID = Request.EntityID.GetValueOrDefault(),
                .RowID = Request.RowID.GetValueOrDefault(),
                .ListExtensionID = Request.ListExtensionID,
                .EventName = Request.EventName,
                .Context = Request.Context
            }
            Dim ctx As New EntityContext(args)
            Dim target As EntityBase = ctx.GetTargetEntity(0)
            ' Snapshot of the target entity taken before the rules run, so GetChanges reports only
            ' what the rules altered.
            Dim entityState As New EntityState(target)

            rules.Execute(ctx)

            ' These are copied before the error checks, so they are returned even when the run is
            ' rolled back.
            Response.EventName = ctx.EventName
            Response.Context = New ContextValueCollection(ctx.Values)
            Response.Prompt = ctx.GetPrompt()
            Response.Redirect = ctx.GetRedirect()

            If ctx.HasErrors Then
                Response.ScriptErrors = New ScriptErrors(ctx.Errors)
                For Each errorText As String In ctx.Errors
                    AddError(errorText)
                Next
                ' Throwing here skips Flush, alerts and change reporting.
                Throw New RollbackException()
            End If

            ' With no prompt the null-conditional yields Nothing, which If treats as False.
            If Response.Prompt?.Rollback Then
                Throw New RollbackException()
            End If

            ctx.Flush()

            If ctx.HasAlerts Then
                Response.ScriptAlerts = New ScriptAlerts(ctx.Alerts)
                For Each alertText As String In ctx.Alerts
                    AddInfo(alertText)
                Next
            End If

            Dim changes As EntityChanges = entityState.GetChanges()
            If changes.Count > 0 Then
                Response.EntityChanges = changes
            End If
        End Sub

        Private Function GetRuleSet() As RuleSet
            Return RuleSetCache.GetRuleSet(Request.ScriptID, Request.ScriptName)
        End Function

#End Region ' Methods

    End Class

End Namespace
