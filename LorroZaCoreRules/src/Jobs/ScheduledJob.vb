' Runs one stored job when Quartz fires it. The job key is parsed as the job record's Guid, the
' record and its run-as user are validated, and then the record's rule script runs inside a task
' context for that user. The outcome is held in a JobEvent, which then drives notification mail to
' the configured user or group and the final status written back to the job record. Instance
' fields carry state between these steps, so InitJobID and InitJob must run before the rest.
' Failures are caught and recorded or logged rather than returned to Quartz.
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports Sydatra.Rules
Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Jobs
Imports LorroZa.Services.Security
Imports Quartz

Namespace Jobs

	Friend NotInheritable Class ScheduledJob
		Implements IJob

		Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ScheduledJob)()

		'============================================================================================
		'= instance
		'============================================================================================

		Private JobID As Guid?
		Private JobName As String
		Private JobEvent As JobEvent
		Private NotifyOnError As String
		Private NotifyOnSuccess As String
		''' <summary>
		''' Set when sending notifications fails; UpdateJob then turns an otherwise successful run
		''' into Attention, or adds details to a failed one.
		''' </summary>
		Private NotifyException As Exception
		''' <summary>
		''' Filled from the job record by InitJob and required by ExecuteRules, which reads its
		''' Value.
		''' </summary>
		Private ScriptID As Guid?

		'============================================================================================
		'= Execute
		'============================================================================================

		Private Sub ExecuteJob(ByVal context As IJobExecutionContext)

			' Without a license the job returns before any record or event is touched, so no run
			' is recorded.
			If Not JobManager.IsLicensed() Then
				JobManager.LicenseUpdated(Application.ProductID)
				Return
			End If

			'execute job
			Try
				' Order matters: InitJobID supplies the Guid that LoadJob needs, and InitJob
				' creates JobEvent and resolves RunAs, which the task context below uses.
				InitJobID(context)
				InitJob()
				Using New TaskContext(JobEvent.RunAs)
					StartJob(context)
					ExecuteRules()
				End Using
			Catch j As JobException
				' JobEvent is Nothing only when the failure came before InitJob created it, such
				' as an unparsable key; with no event to record, the run ends after logging.
				If JobEvent Is Nothing Then
					Log.Error("Job failed!", j)
					Return
				Else
					' For a JobException only its message is recorded, with no details argument,
					' while any other exception is handed to Fail whole.
					JobEvent.Fail(j.Message, Nothing)
				End If
			Catch e As Exception
				If JobEvent Is Nothing Then
					Log.Error("Job failed!", e)
					Return
				Else
					JobEvent.Fail(e)
				End If
			End Try

			'update job event and settings
			JobEvent.DateCompleted = Date.Now

			'send notifications
			Try
				Using New TaskContext(JobEvent.RunAs)
					Using New DataSession()
						SendNotifications()
					End Using
				End Using
			Catch ex As Exception
				If (Log.IsDebugEnabled) Then
					Log.Error("Failed to send notifications!", ex)
				End If
				' A notification failure does not fail the job; it is kept for UpdateJob, which
				' reports it on the event and job status.
				Me.NotifyException = ex
			End Try

			' The status update runs even when notifications failed, and its own failure is only
			' logged.
			Try
				Using New TaskContext(JobEvent.RunAs)
					UpdateJob(context)
				End Using
			Catch e As Exception
				Log.Error("Failed to update job!", e)
			End Try
		End Sub

		Private Sub InitJobID(ByVal context As IJobExecutionContext)
			Dim id = context.JobDetail.Key.Name
			Dim jid As Guid
			' Job keys must be the job record's Guid; a key that is not is unscheduled by name
			' before the failure is raised.
			If Not Guid.TryParse(id, jid) Then
				JobManager.UnScheduleJob(id)
				Throw New JobException("Invalid Job ID: {0}", id)
			Else
				Me.JobID = jid
			End If
		End Sub

		Private Sub InitJob()
			Using New DataSession()
				Dim jobRecord = LoadJob()
				Log.InfoFormat("Job started: {0} ...", jobRecord.Name)
				Me.JobName = jobRecord.Name
				' The event is created before the run-as checks, so failures in those checks are
				' recorded on it instead of only logged.
				Me.JobEvent = New JobEvent(jobRecord, "SYSTEM", Nothing)
				Me.NotifyOnError = jobRecord.NotifyOnError
				Me.NotifyOnSuccess = jobRecord.NotifyOnSuccess

				' The run-as name comes from the event, not directly from the record; a blank
				' value or a missing, inactive or non-Full-license user all end the run as failed.
				Dim runAsName = JobEvent.RunAs
				If String.IsNullOrWhiteSpace(runAsName) Then
					Throw New JobException("Run As not provided and the default is not configured.")
				End If
				Dim runAsUser = User.LoadByName(runAsName)
				If runAsUser Is Nothing Then
					Throw New JobException("Run As user not found: {0}", runAsName)
				End If
				If Not runAsUser.IsActive Then
					Throw New JobException("Run As user not active: {0}", runAsName)
				End If
				If runAsUser.LicenseType <> UserLicenseType.Full Then
					Throw New JobException("Run As user requires a full license: {0}", runAsName)
				End If

				' A missing script is a failure, and ScriptID is assigned only after every check
				' has passed.
				If jobRecord.Script Is Nothing Then
					Throw New JobException("Rule Script not found.")
				End If
				Me.ScriptID = jobRecord.Script.Id
			End Using
		End Sub

		Private Sub StartJob(ByVal context As IJobExecutionContext)
			Using New DataSession()
				Dim jobRecord = LoadJob()
				' LastRunAt takes the event's start time, NextRunAt is Nothing when Quartz reports
				' no further firing, and the record is marked Working while the rules run.
				jobRecord.LastRunAt = JobEvent.DateStarted
				jobRecord.NextRunAt = context.NextFireTimeUtc?.LocalDateTime
				jobRecord.SetStatus(LorroZa.Services.Jobs.JobStatus.Working)
			End Using
		End Sub

		Private Sub ExecuteRules()
			Using New DataSession()
				' A script with no cached rule set returns quietly, so the run counts as
				' successful.
				Dim scriptRules = RuleSetCache.Instance.GetRuleSet(ScriptID.Value)
				If scriptRules Is Nothing Then
					Return																		' rules not found
				End If
				If Log.IsDebugEnabled Then
					Log.DebugFormat("Executing '{0}' rules ...", scriptRules.ScriptName)
				End If
				Dim context As New EntityContext(New EntityContextArgs() With {.IsJob = True})
				scriptRules.Execute(context)
				If Log.IsDebugEnabled Then
					Log.DebugFormat("'{0}' rules executed.", scriptRules.ScriptName)
				End If
				' Errors are copied to the event and then thrown, so the catch in ExecuteJob marks
				' the run failed and Flush is skipped; alerts alone let the run finish and flush.
				If context.HasErrors Then
					Me.JobEvent.SetErrors(context.Errors)
					Throw New JobException("Job failed due to errors in rules.")
				End If
				If context.HasAlerts Then
					Me.JobEvent.SetAlerts(context.Alerts)
				End If
				context.Flush()
			End Using
		End Sub

		Private Sub SendNotifications()
			Dim subject As String
			Dim body As String
			Dim addrs As List(Of String)
			' Failed runs mail the error recipients and every other status mails the success
			' recipients; an empty setting means no mail for that outcome.
			If Me.JobEvent.Status = JobEventStatus.Failed Then
				If String.IsNullOrWhiteSpace(Me.NotifyOnError) Then
					Return																		' not configured
				End If
				subject = String.Format("Job Failed: {0}", Me.JobName)
				body = SystemSetting.GetStringValue("jobs.notification.error.message")
				' An unknown identity, an inactive user, a user without email or a group without
				' usable members throws here, and ExecuteJob stores that as NotifyException.
				addrs = GetAddressList(Me.NotifyOnError, "On error notification failed")
			Else
				If String.IsNullOrWhiteSpace(Me.NotifyOnSuccess) Then
					Return																		' not configured
				End If
				subject = String.Format("Job Successful: {0}", Me.JobName)
				body = SystemSetting.GetStringValue("jobs.notification.success.message")
				addrs = GetAddressList(Me.NotifyOnSuccess, "On success notification failed")
			End If
			If addrs.Count = 0 Then
				Return																			' no active recipients
			End If
			' Tags are built once and shared by every message, and each message goes to a
			' comma-joined batch of recipients.
			Dim tags = GetMailTags()
			For Each addr In GetAddressBatch(addrs)
				Dim message = New GenericMailMessage() With {.SendTo = addr, .Subject = subject, .Body = body}
				message.Send(tags)
			Next
		End Sub

		Private Function GetAddressList(ByVal identName As String, ByVal prefix As String) As List(Of String)
			Dim addrs As New List(Of String)
			Dim ident = Identity.Load(identName)
			If ident Is Nothing Then
				Throw New JobException("{0}, identity not found: {1}", prefix, identName)
			End If
			' A single user must be usable or the whole notification fails, while a group skips
			' inactive members and those without email and fails only when none remain.
			If ident.IsUser Then
				Dim identUser = CType(ident, User)
				If Not identUser.IsActive Then
					Throw New JobException("{0}, user is not active: {1}", prefix, identName)
				End If
				If String.IsNullOrWhiteSpace(identUser.Email) Then
					Throw New JobException("{0}, user has no email address: {1}", prefix, identName)
				End If
				addrs.Add(identUser.Email)
			Else
				Dim identGroup = CType(ident, Group)
				For Each member As User In identGroup
					If member.IsActive AndAlso Not String.IsNullOrWhiteSpace(member.Email) Then
						addrs.Add(member.Email)
					End If
				Next
				If addrs.Count = 0 Then
					Throw New JobException("{0}, group does not contain any active users with email addresses: {1}", prefix, identName)
				End If
			End If
			Return addrs
		End Function

		Private Function GetMailTags() As MailTags
			Dim tags = MailTags.CreateTags()
			tags.AddTag("job-name", Me.JobName)
			tags.AddTag("jobs-url", String.Concat(Application.URL, "/manage/#/module/jobs"))
			' Needs DateCompleted, which ExecuteJob sets before notifications are sent.
			Dim duration = Me.JobEvent.DateCompleted.Value.Subtract(Me.JobEvent.DateStarted)
			' Rebuilding from whole units drops fractional seconds: 75.6 seconds becomes 00:01:15,
			' while 0.8 seconds becomes zero and is reported as less than 1 second.
			duration = New TimeSpan(duration.Days, duration.Hours, duration.Minutes, duration.Seconds)
			If duration < New TimeSpan(0, 0, 1) Then
				tags.AddTag("job-duration", "less than 1 second")
			Else
				tags.AddTag("job-duration", duration.ToString())
			End If
			Return tags
		End Function

		Iterator Private Function GetAddressBatch(ByVal addrs As IEnumerable(Of String)) As IEnumerable(Of String)
			' Addresses are grouped MaxRecipients at a time, so a limit of 2 turns a, b, c into
			' "a,b" and then "c". A limit of 0 never matches after an add, so all addresses end up
			' in the final batch.
			Dim batch = MailServerSettings.Load().MaxRecipients
			Dim pending As New List(Of String)(batch)
			For Each addr In addrs
				pending.Add(addr)
				If pending.Count = batch Then
					Yield String.Join(",", pending)
					pending.Clear()
				End If
			Next
			' Yields the remainder that did not fill a whole batch.
			If (pending.Count > 0) Then
				Yield String.Join(",", pending)
			End If
		End Function

		Private Sub UpdateJob(ByVal context As IJobExecutionContext)
			Using New DataSession()
				Dim jobRecord = LoadJob()
				' NextRunAt is read from the context again after the run.
				jobRecord.NextRunAt = context.NextFireTimeUtc?.LocalDateTime
				If JobEvent.Status = JobEventStatus.Failed Then
					' A failed run keeps its own message as the job status, and any notification
					' error is added only as event details.
					jobRecord.SetStatus(LorroZa.Services.Jobs.JobStatus.Failed, JobEvent.Message)
					If Not NotifyException Is Nothing Then
						Me.JobEvent.NotificationDetails = Me.NotifyException.ToString()
					End If
					Log.InfoFormat("Job failed: {0}", Me.JobName)
				Else
					If NotifyException Is Nothing Then
						jobRecord.SetStatus(LorroZa.Services.Jobs.JobStatus.Ready)
					Else
						' A successful run whose notification failed becomes Attention on the job
						' and Alerted on the event, with the notification error as the message.
						jobRecord.SetStatus(LorroZa.Services.Jobs.JobStatus.Attention, Me.NotifyException.Message)
						JobEvent.Status = JobEventStatus.Alerted
						JobEvent.Message = Me.NotifyException.Message
						' Full exception text is stored only for non-JobException errors, since a
						' JobException's message already names the problem.
						If Not(TypeOf(NotifyException) Is JobException) Then
							Me.JobEvent.NotificationDetails = Me.NotifyException.ToString()
						End If
					End If
					Log.InfoFormat("Job successful: {0}", Me.JobName)
				End If
				' The event is persisted here, after its status and message are final.
				Me.JobEvent.Persist()
			End Using
		End Sub

		Private Function LoadJob() As Job
			' JobID.Value throws if InitJobID has not set it, and each call loads the record again
			' within the caller's data session.
			Dim jobRecord = PersistableBase(Of Job, Guid).Load(Me.JobID.Value)
			If jobRecord Is Nothing Then
				Throw New JobException("Job not found: {0}", Me.JobID.Value)
			End If
			Return jobRecord
		End Function

		'============================================================================================
		'= IJob
		'============================================================================================

		Async Function Execute(context As IJobExecutionContext) As Task Implements IJob.Execute
			' ExecuteJob blocks, so it runs on a pool thread, and the catch keeps any escaping
			' exception from reaching Quartz.
			Await Task.Run(Sub()
							   Try
								   ExecuteJob(context)
							   Catch ex As Exception
								   Log.Error("Job failed!", ex)
							   End Try
						   End Sub)
		End Function

	End Class

End Namespace
