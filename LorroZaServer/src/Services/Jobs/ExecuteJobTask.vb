' Runs one job as a background service task in four progress steps: load and validate the job and
' its run-as user, mark the job Running, execute the job's rule script, then record the outcome.
' Each step opens its own session and transaction and reloads the job by ID, while InitJob stores
' the JobEvent and script ID that the later steps read. A failure in the first three steps is
' recorded on the JobEvent and the task instead of ending the task, so UpdateJob still runs and
' sets the status to Failed or Completed. TaskException is rethrown unchanged.
Imports System.Transactions
Imports System.Security.Principal
Imports System.ServiceModel
Imports Sydatra.Rules
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Core
Imports Sydatra.Core.Tasks
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports LorroZa.Services.Jobs
Imports LorroZa.Core
Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Rules.Jobs
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Security

Namespace Services.Jobs
    Friend NotInheritable Class ExecuteJobTask
        Inherits ServiceTask

        Private ReadOnly JobID As Guid
        ''' <summary>
        ''' Created by InitJob and Nothing until then; the catch block in ExecuteTask relies on that
        ''' to tell whether the failure came before it existed.
        ''' </summary>
        Private JobEvent As JobEvent
        ''' <summary>
        ''' Set by InitJob only after every validation passes.
        ''' </summary>
        Private ScriptID As Guid?

        Private Sub New(id As Guid)
            Me.JobID = id
        End Sub

        Friend Shared Function Run(id As Guid) As Guid
            Dim t As New ExecuteJobTask(id)
            t.RunTask(AddressOf t.ExecuteTask, Nothing)
            Return t.Id
        End Function

        Private Sub ExecuteTask(state As Object)
            ' The licence gate is checked before any progress steps are added.
            If Not JobManager.IsLicensed Then
                FailTask("Jobs module not licensed.")
            End If

            AddSteps(4)

            Try
                InitJob()
                NextStep(1)

                ' Set the TaskContext to the JobEvent.ExecutedAs user so that any calls to load an entity will properly filter
                ' based on the user's permissions and any other security-related checks will run as this user.
                UserInfo.SetCurrentUserName(JobEvent.ExecutedAs)

                StartJob()
                NextStep(1)

                ExecuteRules()
                NextStep(1)
            Catch e As TaskException
                Throw
            Catch e As Exception
                ' When the failure happened before the JobEvent was created, there is nothing to
                ' record the error on, so the task is failed directly with the message.
                If JobEvent Is Nothing Then
                    FailTask(e.Message)
                End If

                AddError(e.Message)

                ' Marking the event failed is what makes UpdateJob set the job status to Failed.
                JobEvent.Fail(e)
                Failed = True
            End Try

            Try
                ' Reached both after success and after a recorded failure, so the job never stays
                ' in the Running state set by StartJob.
                UpdateJob()
                NextStep(1)
            Catch e As TaskException
                Throw
            Catch e As Exception
                Log.Error("Failed to update job!", e)
                FailTask("Failed to update job.")
            End Try
        End Sub

        Private Sub InitJob()
            SetInfo("Loading job ...")

            Using s As New CoreSession()
                Using tx As New CoreTransaction()
                    ' Load the job and start setting up the JobEvent with important info.
                    Dim currentJob As Job = LoadJob()
                    ' The JobEvent is built from the loaded job and the task's user, and it
                    ' supplies the ExecutedAs name that is checked below.
                    JobEvent = New JobEvent(currentJob, TaskContext.UserName, Nothing)

                    ' The checks run in order: blank run-as name, unknown user, missing script.
                    ' Each one throws JobException, which ExecuteTask catches and records on the
                    ' JobEvent.
                    Dim execUser = User.LoadByName(JobEvent.ExecutedAs)

                    If String.IsNullOrWhiteSpace(JobEvent.ExecutedAs) Then
                        Throw New JobException("Execute As is required and no default was provided.")
                    ElseIf execUser Is Nothing Then
                        Throw New JobException("User not found: {0}", JobEvent.ExecutedAs)
                    ElseIf currentJob.Script Is Nothing Then
                        Throw New JobException("Rule Script not found.")
                    End If

                    ' The script ID is kept because ExecuteRules runs in a later, separate session
                    ' and cannot use this job instance.
                    ScriptID = currentJob.Script.Id
                End Using
            End Using
        End Sub

        Private Sub StartJob()
            SetInfo("Starting job ...")

            Using s As New CoreSession()
                Using tx As New CoreTransaction()
                    Dim currentJob As Job = LoadJob()
                    ' The run time comes from the event's start date, so the job and its event
                    ' show the same start.
                    currentJob.LastRunAt = JobEvent.DateStarted
                    currentJob.Status = JobStatus.Running
                End Using
            End Using
        End Sub

        Private Sub UpdateJob()
            SetInfo("Updating job ...")

            Using s As New CoreSession()
                Using tx As New CoreTransaction()
                    Dim currentJob As Job = LoadJob()

                    ' Failed is set either by ExecuteTask's catch block or by the JobEvent itself;
                    ' the status is written to the job loaded in this transaction.
                    If Me.JobEvent.Failed Then
                        currentJob.Status = JobStatus.Failed
                    Else
                        currentJob.Status = JobStatus.Completed
                    End If

                    ' The completion time is stamped and the event persisted in the same
                    ' transaction as the status change.
                    JobEvent.DateCompleted = DateTime.Now
                    JobEvent.Persist()
                End Using
            End Using

        End Sub

        Private Sub ExecuteRules()
            Try
                Dim rules As RuleSet

                Using s As New CoreSession()
                    Using t As New CoreTransaction()
                        SetInfo("Loading rules ...")

                        ' ScriptID.Value is safe here because InitJob either set it or threw, and
                        ' a throw skips ExecuteRules.
                        rules = RuleSetCache.Instance.GetRuleSet(Me.ScriptID.Value)
                        If rules Is Nothing Then
                            AddWarn("No rules to be executed.")

                            ' Leaving the Try without an exception means a job with no rules still
                            ' ends Completed, with only a warning.
                            Exit Try
                        End If

                        If Log.IsDebugEnabled Then
                            Log.DebugFormat("Executing '{0}' rules ...", rules.ScriptName)
                        End If

                        ExecuteRules(rules)

                        ' Writes changes the rules made through the extension session before the
                        ' transaction closes.
                        ExtensionSession.GetCurrent.Flush(Nothing)

                        If Log.IsDebugEnabled Then
                            Log.DebugFormat("'{0}' rules executed.", rules.ScriptName)
                        End If
                    End Using
                End Using
            Catch e As RuleException
                ' A RuleException becomes a task error that lists each tag as "key = value". It is
                ' then rethrown as JobException so ExecuteTask records the failure.
                Dim message = Me.CreateError(e.Message)
                For Each tag In e.Tags
                    message.AddError("{0} = {1}", tag.Key, tag.Value)
                Next

                Me.AddMessage(message)

                ' JobException is not caught by this handler, so errors thrown by the inner
                ' ExecuteRules overload pass straight up to ExecuteTask.
                Throw New JobException("Failed to execute rules.")
            End Try
        End Sub

        Private Sub ExecuteRules(rules As RuleSet)
            SetInfo("Executing rules ...")

            Dim context As EntityContext = New EntityContext(0, 0, Nothing)
            context.SetServiceTask(Me)

            ' This context flag lets the rules tell that they are running inside a job.
            context.Value("RuleEvent.Context.JobActive") = True

            rules.Execute(context)

            ' Rule errors go into a task message and onto the JobEvent, then the job fails through
            ' the JobException.
            If context.HasErrors Then
                Dim m = Me.CreateError("Errors:")
                For Each e In context.Errors
                    m.AddError(e)
                Next
                Me.AddMessage(m)

                JobEvent.SetErrors(context.Errors)

                Throw New JobException("Job failed due to errors in rules.")
            End If

            ' Alerts are reported and saved on the event but do not fail the job.
            If context.HasAlerts Then
                Dim m = Me.CreateInfo("Alerts:")
                For Each a In context.Alerts
                    m.AddInfo(a)
                Next
                Me.AddMessage(m)

                JobEvent.SetAlerts(context.Alerts)
            End If
        End Sub

        Private Function LoadJob() As Job
            Dim currentJob As Job = Job.Load(Me.JobID)
            If currentJob Is Nothing Then
                ' Each step reloads the job by ID, so a job deleted between steps fails the task
                ' at that step.
                FailTask("Job not found.")
            End If

            Return currentJob
        End Function

        ''' <summary>
        ''' The message is built with String.Format, so a call with no arguments, such as "Rule
        ''' Script not found.", keeps its text unchanged.
        ''' </summary>
        Private NotInheritable Class JobException
            Inherits Exception

            Friend Sub New(fmt As String, ByVal ParamArray args() As Object)
                MyBase.New(String.Format(fmt, args))
            End Sub
        End Class

    End Class
End Namespace
