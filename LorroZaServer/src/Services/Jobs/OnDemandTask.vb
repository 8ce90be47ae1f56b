Imports System.Threading
Imports Sydatra.Core.Rules
Imports Sydatra.Core.Security
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Rules.Jobs
Imports LorroZa.Core.Security
Imports LorroZa.Core.Jobs
Imports LorroZa.Services.Security
Imports LorroZa.Services.Jobs

Namespace Services.Jobs

    '----------------------------------------------------------------------------------------------------
    ' task
    '----------------------------------------------------------------------------------------------------

    Friend NotInheritable Class OnDemandTask
        Inherits ServiceTask

        ''' <summary>
        ''' Only the job ID is kept between steps. Every step reloads the Job in its own data
        ''' session through LoadJob.
        ''' </summary>
        Private ReadOnly JobID As Guid
        ''' <summary>
        ''' Created in InitJob and shared by every later step. It carries RunAs, the start date,
        ''' status, errors and alerts, and it is persisted in UpdateJob.
        ''' </summary>
        Private JobEvent As JobEvent
        ''' <summary>
        ''' Captured in InitJob so ExecuteRules can fetch the rule set by ID without reloading the
        ''' job.
        ''' </summary>
        Private ScriptID As Guid?

        '----------------------------------------------------------------------------------------------------
        ' start
        '----------------------------------------------------------------------------------------------------

        Private Sub New(id As Guid)
            Me.JobID = id
        End Sub

        ''' <summary>
        ''' Creates the task for one job, starts RunJobTask through RunTask, and returns the task ID
        ''' for tracking.
        ''' </summary>
        Friend Shared Function Run(id As Guid) As TaskDTO
            Dim task = New OnDemandTask(id)
            task.RunTask(AddressOf task.RunJobTask, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        '----------------------------------------------------------------------------------------------------
        ' tasks
        '----------------------------------------------------------------------------------------------------

        Private Sub RunJobTask(state As Object)

            ' if not licensed then throw error and exit
            If Not JobManager.IsLicensed() Then
                FailTask("Jobs module not licensed.")
            End If

            ' Four steps: init, start, rule execution, and update, with one NextStep after each.
            AddSteps(4)

            ' init job

            Try
                ' InitJob must run first because it sets JobEvent and ScriptID. The following line
                ' then switches the current user to the job's RunAs name, so StartJob and the
                ' rules run under that user.
                InitJob()
                NextStep()
                CurrentUser.SetName(JobEvent.RunAs)
                StartJob()
                NextStep()
                ExecuteRules()
                NextStep()
            Catch ex As TaskException
                ' TaskException is rethrown as is, so task-level failures bypass the job-failure
                ' handling below.
                Throw
            Catch ex As Exception
                ' A null JobEvent means the error happened before InitJob created the event, so
                ' there is no event to mark as failed.
                If JobEvent Is Nothing Then
                    FailTask(ex.Message)
                End If
                ' Otherwise the failure is recorded on the task and on the event, and control
                ' falls through to UpdateJob. That is how the job's Failed status and the event
                ' get persisted.
                AddError(ex.Message)
                JobEvent.Fail(ex)
                Failed = True
            End Try

            ' update job

            Try
                ' Runs after both success and caught failure, turning the event's status into the
                ' job status.
                UpdateJob()
                NextStep()
            Catch ex As TaskException
                Throw
            Catch ex As Exception
                ' The full exception goes to the log, while the task only reports a short message.
                Log.Error("Failed to update job!", ex)
                FailTask("Failed to update job.")
            End Try

        End Sub

        '----------------------------------------------------------------------------------------------------
        ' Init
        '----------------------------------------------------------------------------------------------------

        Private Sub InitJob()
            ' Validates the job before anything changes. The job must exist, and the RunAs user
            ' must exist, be active and hold a full license. The job must also have a rule script.
            SetInfo("Loading job ...")
            Using New DataSession()

                Dim currentJob As Job = LoadJob()

                ' The event is built from the job and the user who started the task. RunAs is read
                ' from this event, not from the job directly.
                JobEvent = New JobEvent(currentJob, TaskContext.UserName)

                ' run user

                If String.IsNullOrWhiteSpace(JobEvent.RunAs) Then
                    Throw New JobException("Run As is required and no default was provided.")
                End If

                Dim runUser As LorroZa.Core.Security.User = LorroZa.Core.Security.User.LoadByName(JobEvent.RunAs)

                ' Checks run in order (missing, inactive, not full license), so only the first
                ' failing condition is reported.
                If runUser Is Nothing Then
                    Throw New JobException("Run As user not found: {0}", JobEvent.RunAs)
                ElseIf Not runUser.IsActive Then
                    Throw New JobException("Run As user not active: {0}", JobEvent.RunAs)
                ElseIf runUser.LicenseType <> UserLicenseType.Full Then
                    Throw New JobException("Run As user requires a full license: {0}", JobEvent.RunAs)
                End If

                ' script ID

                If currentJob.Script Is Nothing Then
                    Throw New JobException("Rule Script not found.")
                Else
                    ScriptID = currentJob.Script.Id
                End If

            End Using
        End Sub

        ''' <summary>
        ''' Reloads the job in a fresh session, stamps LastRunAt with the event's start date and
        ''' marks it Running.
        ''' </summary>
        Private Sub StartJob()
            SetInfo("Starting job ...")
            Using New DataSession()

                Dim currentJob As Job = LoadJob()

                currentJob.LastRunAt = JobEvent.DateStarted
                currentJob.SetStatus(LorroZa.Services.Jobs.JobStatus.Running)
                Log.InfoFormat("Job started: {0} ...", currentJob.Name)

            End Using
        End Sub

        ''' <summary>
        ''' Failure status carries the event's message. DateCompleted is set just before Persist so
        ''' the saved event holds the completion time.
        ''' </summary>
        Private Sub UpdateJob()
            SetInfo("Updating job ...")
            Using New DataSession()

                Dim currentJob As Job = LoadJob()

                If JobEvent.Status = JobEventStatus.Failure Then
                    currentJob.SetStatus(LorroZa.Services.Jobs.JobStatus.Failed, JobEvent.Message)
                Else
                    currentJob.SetStatus(LorroZa.Services.Jobs.JobStatus.Success)
                End If

                JobEvent.DateCompleted = DateTime.Now
                JobEvent.Persist()

                If JobEvent.Status = JobEventStatus.Failure Then
                    Log.InfoFormat("Job failed: {0}", currentJob.Name)
                Else
                    Log.InfoFormat("Job successful: {0}", currentJob.Name)
                End If

            End Using
        End Sub

        '----------------------------------------------------------------------------------------------------
        ' Execute
        '----------------------------------------------------------------------------------------------------

        Private Sub ExecuteRules()
            ' A RuleException becomes a task error message plus one line per tag, then a
            ' JobException, which RunJobTask's general catch records as a job failure.
            Try
                Using New DataSession()

                    ' rules

                    SetInfo("Loading rules ...")
                    ' ScriptID has a value here because InitJob either sets it or throws before
                    ' this step is reached.
                    Dim rules = RuleSetCache.Instance.GetRuleSet(Me.ScriptID.Value)
                    ' A missing rule set only adds a warning. The event is not failed, so the job
                    ' ends as Success.
                    If rules Is Nothing Then
                        AddWarn("No rules to be executed.")
                        Return
                    Else
                        If Log.IsDebugEnabled Then
                            Log.DebugFormat("Executing '{0}' rules ...", rules.ScriptName)
                        End If
                        ExecuteRules(rules)
                        If Log.IsDebugEnabled Then
                            Log.DebugFormat("'{0}' rules executed.", rules.ScriptName)
                        End If
                    End If

                End Using
            Catch ex As RuleException
                Dim msg = CreateError(ex.Message)
                ' Each tag is added as a "key = value" line under the error message.
                For Each tag In ex.Tags
                    msg.AddError("{0} = {1}", tag.Key, tag.Value)
                Next
                AddMessage(msg)
                Throw New JobException("Failed to execute rules.")
            End Try
        End Sub

        ''' <summary>
        ''' Runs the rule set in a job context, with IsJob set on the context arguments.
        ''' </summary>
        Private Sub ExecuteRules(rules As RuleSet)
            SetInfo("Executing rules ...")

            Dim args As EntityContextArgs = New EntityContextArgs(Me, True, True) With
                {
                    .IsJob = True
                }

            Dim context As EntityContext = New EntityContext(args)

            rules.Execute(context)

            ' Errors take precedence. When there are errors, alerts are not recorded and the throw
            ' skips Flush, so the context's pending work is not flushed.
            If context.HasErrors Then
                For Each err As String In context.Errors
                    AddError(err)
                Next
                JobEvent.SetErrors(context.Errors)
                Throw New JobException("Job failed due to errors in rules.")
            ElseIf context.HasAlerts Then
                For Each msg In context.Alerts
                    AddInfo(msg)
                Next
                JobEvent.SetAlerts(context.Alerts)
            End If

            ' Reached only when the rules produced no errors, with or without alerts.
            context.Flush()

        End Sub

        '----------------------------------------------------------------------------------------------------
        ' load
        '----------------------------------------------------------------------------------------------------

        Private Function LoadJob() As Job
            ' Loads the job by the stored ID in whichever data session the caller has open. A
            ' missing job is reported through FailTask.
            Dim loadedJob As Job = Job.Load(JobID)
            If loadedJob Is Nothing Then
                FailTask("Job not found.")
            End If
            Return loadedJob
        End Function

#Region "JobException"

        ''' <summary>
        ''' Private exception whose message is built with String.Format. For example, "Run As user
        ''' not found: {0}" with "svc" gives "Run As user not found: svc".
        ''' </summary>
        Private NotInheritable Class JobException
            Inherits Exception

            Friend Sub New(fmt As String, ParamArray args() As Object)
                MyBase.New(String.Format(fmt, args))
            End Sub

        End Class

#End Region

    End Class

End Namespace
