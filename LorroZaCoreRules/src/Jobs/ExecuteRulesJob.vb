' Runs a scheduled rule script as a Quartz job. The job key names a stored job by GUID, and the
' job record supplies the user to run as and the rule script, whose cached rule set is executed in
' an entity context. ExecuteJob drives the steps in a fixed order: InitJobID, InitJob, StartJob,
' ExecuteRules, then UpdateJob. Each later step reads the JobID, JobName, JobEvent and ScriptID
' fields set by earlier steps. Every database step opens its own session and transaction and
' reloads the job. Failures after the job event exists are recorded on it and still reach
' UpdateJob, so the job ends as Failed or Ready.
Imports Sydatra.Data
Imports LorroZa.Core.Jobs
Imports LorroZa.Services.Jobs
Imports Sydatra.Rules
Imports Quartz
Imports System.Threading.Tasks

Namespace Jobs
    ''' <summary>
    ''' Executes rules.
    ''' </summary>
    Friend NotInheritable Class ExecuteRulesJob
        Implements IJob

#Region " JobException class "

        Private NotInheritable Class JobException
            Inherits Exception

            Friend Sub New(fmt As String, ParamArray args() As Object)
                MyBase.New(String.Format(fmt, args))
            End Sub

        End Class

#End Region

        Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of ExecuteRulesJob)()

        Private Async Function Execute(context As IJobExecutionContext) As Task Implements IJob.Execute
            ' The work runs on a thread-pool task, and every exception is logged here so that none
            ' leaves IJob.Execute.
            Await Task.Run(Sub()
                               Try
                                   ' Main method
                                   Me.ExecuteJob(context)
                               Catch ex As Exception
                                   Log.Error("Job failed!", ex)
                               End Try
                           End Sub)
        End Function

        ''' <summary>
        ''' These fields are filled in by InitJobID and InitJob and read by every later step;
        ''' JobEvent stays Nothing until InitJob creates it.
        ''' </summary>
        Private JobID As Guid?
        Private JobName As String
        Private JobEvent As JobEvent
        Private ScriptID As Guid?


        Private Sub ExecuteJob(context As IJobExecutionContext)

            ' Verify license
            If Not JobManager.IsLicensed() Then
                ' The run ends before the job is loaded or marked Running.
                JobManager.LicenseUpdated(Application.ProductID)
                Return
            End If

            Try
                Me.InitJobID(context)
                Me.InitJob()

                Log.InfoFormat("Job started: {0} ...", Me.JobName)

                ' Initialize task context as configured user
                Using New Sydatra.Core.Tasks.TaskContext(Me.JobEvent.ExecutedAs)

                    ' Start job
                    Me.StartJob(context)

                    ' Execute rules
                    Me.ExecuteRules()

                End Using

            Catch ex As Exception
                ' JobEvent is Nothing when the key was not a GUID or the job could not be loaded;
                ' with no event to record the failure on, UpdateJob is skipped.
                If Me.JobEvent Is Nothing Then
                    Log.Error("Job failed!", ex)
                    Return
                Else
                    ' Any later failure, including a missing user, a missing script or rule
                    ' errors, marks the event failed and falls through to UpdateJob.
                    Me.JobEvent.Fail(ex)
                End If
            End Try

            Try
                ' A new task context is opened because the first one was disposed at its End Using
                ' or when the exception left it.
                Using New Sydatra.Core.Tasks.TaskContext(Me.JobEvent.ExecutedAs)

                    ' Update job
                    Me.UpdateJob(context)

                End Using

                Log.InfoFormat("Job complete: {0}", Me.JobName)

            Catch ex As Exception
                Log.Error("Failed to update job!", ex)
            End Try

        End Sub

        Private Sub InitJobID(context As IJobExecutionContext)
            Dim jobKey As String = context.JobDetail.Key.Name
            Dim jobGuid As Guid
            If Guid.TryParse(jobKey, jobGuid) Then
                Me.JobID = jobGuid
            Else
                ' A key that is not a GUID can never load a job, so the schedule is removed before
                ' failing; JobEvent is still Nothing, so the caller only logs.
                JobManager.Instance.UnScheduleJob(jobKey)
                Throw New JobException("Invalid Job ID: {0}", jobKey)
            End If
        End Sub

        Private Sub InitJob()

            Using New CoreSession

                Using New CoreTransaction

                    ' Load job
                    Dim currentJob = Me.LoadJob()
                    Me.JobName = currentJob.Name

                    ' Create job event
                    Me.JobEvent = New JobEvent(currentJob, "SYSTEM", Nothing)
                    If String.IsNullOrWhiteSpace(Me.JobEvent.ExecutedAs) Then
                        Throw New JobException("Execute As is required and no default was provided.")
                    End If

                    ' Validate user
                    If Security.User.LoadByName(Me.JobEvent.ExecutedAs) Is Nothing Then
                        Throw New JobException("User not found: {0}", Me.JobEvent.ExecutedAs)
                    End If

                    ' Validate script
                    If currentJob.Script Is Nothing Then
                        Throw New JobException("Rule Script not found.")
                    Else
                        ' ScriptID is set only after every check passes, and ExecuteRules reads
                        ' its Value without a check.
                        Me.ScriptID = currentJob.Script.Id
                    End If

                End Using

            End Using

        End Sub

        Private Sub StartJob(context As IJobExecutionContext)

            Using New CoreSession

                Using New CoreTransaction

                    ' Load job
                    Dim currentJob As Job = Me.LoadJob()

                    ' Update job
                    currentJob.LastRunAt = Me.JobEvent.DateStarted
                    ' NextFireTimeUtc is Nothing when the trigger will not fire again, which
                    ' clears NextRunAt; otherwise the UTC time is converted to local time.
                    currentJob.NextRunAt = context.NextFireTimeUtc?.LocalDateTime
                    currentJob.Status = JobStatus.Running

                End Using

            End Using

        End Sub

        Private Sub ExecuteRules()

            Try
                Using New CoreSession

                    Using New CoreTransaction

                        ' Get ruleset
                        Dim scriptRules As Sydatra.Rules.RuleSet = RuleSetCache.Instance.GetRuleSet(Me.ScriptID.Value)
                        ' A missing rule set returns without an error, so the job ends as Ready.
                        If scriptRules Is Nothing Then
                            Return
                        End If

                        If Log.IsDebugEnabled Then
                            Log.DebugFormat("Executing '{0}' rules ...", scriptRules.ScriptName)
                        End If

                        ' Execute rules
                        Dim ctx As New EntityContext(0, 0, Nothing)
                        ctx.Value("RuleEvent.Context.JobActive") = True
                        scriptRules.Execute(ctx)

                        If Log.IsDebugEnabled Then
                            Log.DebugFormat("'{0}' rules executed.", scriptRules.ScriptName)
                        End If

                        ' Process errors
                        If ctx.HasErrors Then
                            ' Errors are stored on the event before the throw so that UpdateJob
                            ' persists them; the throw also skips the alerts and the flush below.
                            Me.JobEvent.SetErrors(ctx.Errors)
                            Throw New JobException("Job failed due to errors in rules.")
                        End If

                        ' Process alerts
                        If ctx.HasAlerts Then
                            Me.JobEvent.SetAlerts(ctx.Alerts)
                        End If

                        ' Reached only when the rules produced no errors.
                        Extensions.ExtensionSession.GetCurrent.Flush(Nothing)

                    End Using

                End Using

            Catch ex As RuleException

                Dim msg As New Text.StringBuilder(ex.Message)
                For Each kvp In ex.Tags
                    msg.AppendLine()
                    msg.AppendFormat("{0} = {1}", kvp.Key, kvp.Value)
                Next
                ' The message is passed as a format argument, so braces in the rule message or
                ' tags cannot break String.Format; each tag follows on its own line as "key =
                ' value".
                Throw New JobException("{0}", msg.ToString)

            End Try

        End Sub

        Private Sub UpdateJob(context As IJobExecutionContext)

            Using New CoreSession

                Using New CoreTransaction

                    ' Load job
                    Dim currentJob As Job = Me.LoadJob()

                    ' Update job
                    currentJob.NextRunAt = context.NextFireTimeUtc?.LocalDateTime

                    ' Failed is set by JobEvent.Fail in ExecuteJob's catch; otherwise the job goes
                    ' back to Ready for its next run.
                    If Me.JobEvent.Failed Then
                        currentJob.Status = JobStatus.Failed
                    Else
                        currentJob.Status = JobStatus.Ready
                    End If

                    ' Update job event
                    Me.JobEvent.DateCompleted = Date.Now
                    Me.JobEvent.Persist()

                End Using

            End Using

        End Sub

        Private Function LoadJob() As Job
            Dim loadedJob = Job.Load(Me.JobID.Value)
            ' Each step calls this in its own session, so a job deleted mid-run fails whichever
            ' step reloads it next.
            If loadedJob Is Nothing Then Throw New JobException("Job not found: {0}", Me.JobID.Value)
            Return loadedJob
        End Function

    End Class

End Namespace
