' Defines two background tasks for system variables, each started by a shared Run that queues its
' work through RunTask and returns a TaskDTO with the task ID at once. UpdateVariableTask copies a
' VariableDTO onto the stored variable and then runs a rule set against it, all in one session and
' transaction. A missing variable or rule errors raise RollbackException, which marks the task
' failed. DeleteVariablesTask deletes a list of variables in one transaction, skipping ones that
' no longer exist and keeping, with a warning, ones still referenced.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

Imports Sydatra.Server.Services.Tasks

Imports LorroZa.Core.Rules
Imports LorroZa.Core.Variables

Imports LorroZa.Services.Variables

Namespace Services.Variables

    Friend NotInheritable Class UpdateVariableTask : Inherits ServiceTask

        Private ReadOnly Rules As RuleSet
        Private ReadOnly Source As VariableDTO
        ''' <summary>
        ''' Set by LoadVariable and read by the later actions, so it is only usable after the first
        ''' action has run.
        ''' </summary>
        Private Target As SystemVariable

        Private Sub New(ByVal rules As RuleSet, ByVal source As VariableDTO)
            Me.Rules = rules
            Me.Source = source
        End Sub

        Friend Shared Function Run(ByVal rules As RuleSet, ByVal source As VariableDTO) As TaskDTO
            Dim task As New UpdateVariableTask(rules, source)
            task.RunTask(AddressOf task.DoUpdate, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub DoUpdate(ByVal state As Object)
            Try
                Using New CoreSession
                    Using New CoreTransaction
                        DoUpdate()
                    End Using
                End Using
            Catch ex As RollbackException
                Failed = True
            End Try
        End Sub

        Private Sub DoUpdate()
            AddInfo("Updating variable ...")
            SetAction("Updating variable ...")
            ' Actions run in the order added: UpdateVariable and ExecuteRules use Target, which
            ' LoadVariable assigns.
            AddAction(AddressOf LoadVariable)
            AddAction(AddressOf UpdateVariable)
            AddAction(AddressOf ExecuteRules)
            ExecuteActions()
        End Sub

        Private Sub LoadVariable()
            ' Source.ID is nullable; Value throws InvalidOperationException if the DTO carries no
            ' ID.
            Target = SystemVariable.Load(Source.ID.Value)
            If Target Is Nothing Then
                AddError("Variable not found: {0}", Source.Name)
                Throw New RollbackException
            End If
        End Sub

        Private Sub UpdateVariable()
            Target.Name = Source.Name
            Target.Description = Source.Description
            Target.Type = Source.Type
            Target.SetValue(Source.Value)
        End Sub

        Private Sub ExecuteRules()
            AddInfo("Executing rules ...")
            SetAction("Executing rules ...")
            Dim eca As New EntityContextArgs(Me, True, True) With {
                .Variable = Target
            }
            Dim ec As New EntityContext(eca)
            Try
                If Log.IsDebugEnabled Then
                    Log.DebugFormat("Executing rules: {0} ...", Rules.ScriptName)
                End If
                Rules.Execute(ec)
            Catch ex As RuleException
                AddRulesError(ex)
                Throw New UpdateException(ex, "Failed to execute rules.")
            Catch ex As Exception
                Throw New UpdateException(ex, "Failed to execute rules.")
            End Try
            ' Errors collected by the rules abort the update, so Flush is only reached when the
            ' rules reported none.
            If ec.HasErrors Then
                AddRulesErrors(ec)
                AddError("Failed to update variable due to errors in rules.")
                Throw New RollbackException
            End If
            ec.Flush()
            If ec.HasAlerts Then
                AddRulesAlerts(ec)
            End If
            If Log.IsDebugEnabled Then
                Log.DebugFormat("Rules executed: {0}", Rules.ScriptName)
            End If
        End Sub

        Private Sub AddRulesError(ByVal ex As RuleException)
            ' All tags go into one message as "key = value" lines under the rule's error text.
            Dim msg As TaskMessageDTO = CreateError(ex.Message)
            For Each e As KeyValuePair(Of String, Object) In ex.Tags
                msg.AddInfo("{0} = {1}", e.Key, e.Value)
            Next
            AddMessage(msg)
        End Sub

        Private Sub AddRulesErrors(ByVal ctx As Context)
            For Each e As String In ctx.Errors
                AddError(e)
            Next
        End Sub

        Private Sub AddRulesAlerts(ByVal ctx As Context)
            For Each a As String In ctx.Alerts
                AddInfo(a)
            Next
        End Sub

        Private NotInheritable Class UpdateException : Inherits Exception

            ''' <summary>
            ''' fmt passes through String.Format, so literal braces in it must be doubled.
            ''' </summary>
            Friend Sub New(ByVal fmt As String, ByVal ParamArray args() As Object)
                MyBase.New(String.Format(fmt, args))
            End Sub

            Friend Sub New(ByVal ex As Exception, ByVal fmt As String, ByVal ParamArray args() As Object)
                MyBase.New(String.Format(fmt, args), ex)
            End Sub

        End Class

    End Class

    Friend NotInheritable Class DeleteVariablesTask : Inherits ServiceTask

        Private ReadOnly VarIDs As GuidCollection

        Private Sub New(ByVal varIDs As GuidCollection)
            Me.VarIDs = varIDs
        End Sub

        Friend Shared Function Run(ByVal varIDs As GuidCollection) As TaskDTO
            Dim task As New DeleteVariablesTask(varIDs)
            task.RunTask(AddressOf task.DoDelete, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub DoDelete(ByVal state As Object)
            Using New CoreSession
                Using New CoreTransaction
                    DeleteVariables()
                End Using
            End Using
        End Sub

        Private Sub DeleteVariables()
            ' One step per ID; NextStep follows each ID whether it was deleted, kept or missing.
            AddSteps(VarIDs.Count)
            For Each varID As Guid In VarIDs
                DeleteVariable(varID)
                NextStep(1)
            Next
        End Sub

        Private Sub DeleteVariable(ByVal varID As Guid)
            Dim var As SystemVariable = SystemVariable.Load(varID)
            ' IDs that no longer load are skipped silently; a referenced variable is kept with a
            ' warning and the loop goes on with the next ID.
            If var IsNot Nothing Then
                If var.IsReferenced() Then
                    AddWarn("Cannot delete '{0}' because it is currently in use.", var.Name)
                    Return
                End If
                AddInfo("Deleting '{0}' ...", var.Name)
                SetAction("Deleting '{0}' ...", var.Name)
                var.Delete()
            End If
        End Sub

    End Class

End Namespace
