' Owns one shared Quartz-based scheduler and keeps it in step with the stored jobs and the product
' license. Init creates the scheduler once, starts it only when licensed, and schedules every
' stored job. Shutdown releases the scheduler so Init may run again, and LicenseUpdated switches
' it between started and standby. ScheduleJob turns a job's schedule into a cron trigger and a job
' detail that share the job's key, then records the outcome on the job as a status, a warning or a
' next run time. ScheduleJob and UnScheduleJob use the shared scheduler directly, so they expect
' Init to have run.
Imports Sydatra.Core.Licensing
Imports LorroZa.Services.Jobs
Imports Quartz

Namespace Jobs

  Public NotInheritable Class JobManager

#Region " Constants "

    ''' <summary>
    ''' Every job detail lives in this group and every trigger in the triggers group, each named by
    ''' the job's key, so a key alone locates both.
    ''' </summary>
    Private Const GROUP_JOBS As String = "jobs"
    Private Const GROUP_TRIGGERS As String = "triggers"

#End Region

#Region " Fields "

    Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of JobManager)()
    ''' <summary>
    ''' Nothing until Init runs, and Nothing again after Shutdown.
    ''' </summary>
    Private Shared Scheduler As JobScheduler
    ''' <summary>
    ''' Together with Lock, this makes Init run once until the next Shutdown.
    ''' </summary>
    Private Shared InitCalled As Boolean = False
    Private Shared ReadOnly [Lock] As New Object()

#End Region

#Region " Constructors "

    ' Private constructor to enforce utility class principles...
    Private Sub New()
    End Sub

#End Region

#Region " Methods "

    Public Shared Sub Init()
      SyncLock [Lock]
        ' Repeat calls return at once, so Init never schedules the jobs twice.
        If InitCalled Then Return
        InitCalled = True
        Scheduler = New JobScheduler()
        ' Jobs are scheduled below whether or not the module is licensed. LicenseUpdated calls
        ' Start later if a license arrives.
        If IsLicensed() Then
          Scheduler.Start(False)
        ElseIf Log.IsDebugEnabled Then
          Log.Debug("Jobs module is not licensed.")
        End If
        ' The data session spans the whole listing loop. A job that fails to schedule gets a
        ' warning and does not stop the rest.
        Using New Sydatra.Data.DataSession()
          For Each job In LorroZa.Core.Jobs.Job.List()
            Try
              ScheduleJob(job)
            Catch ex As Exception
              job.Warn(ex.Message)
              If Log.IsDebugEnabled Then
                Log.WarnFormat(ex, "Failed to schedule job: {0}", job.Name)
              End If
            End Try
          Next
          Return
        End Using
      End SyncLock
    End Sub

    Public Shared Sub Shutdown(wait As Boolean)
      SyncLock [Lock]
        If Scheduler IsNot Nothing Then
          Scheduler.Shutdown(wait)
          Scheduler = Nothing
          ' Clearing the flag lets a later Init build a fresh scheduler and reschedule everything.
          InitCalled = False
        End If
      End SyncLock
    End Sub

    Public Shared Sub ScheduleJob(job As LorroZa.Core.Jobs.Job)
      ' A disabled job gets no trigger, and its next run time is cleared.
      If Not job.Enabled Then
        job.NextRunAt = Nothing
        Return
      End If
      Try
        ' Each check warns on the job and returns without throwing. Only unexpected errors reach
        ' the Catch, which also warns the job instead of rethrowing.
        If Not CheckSchedule(job) Then Return
        Dim trigger = CreateTrigger(job)
        If Not CheckTrigger(job, trigger) Then Return
        Dim jobDetail = CreateJob(job)
        If Not Scheduler.ScheduleJob(jobDetail, trigger) Then Return
        job.SetStatus(JobStatus.OK, Nothing)
        ' Quartz gives the next fire time in UTC as a nullable offset. It is stored as local time,
        ' or as Nothing when there is no next run.
        job.NextRunAt = trigger.GetNextFireTimeUtc()?.LocalDateTime
        If Log.IsDebugEnabled Then
          Log.DebugFormat("Job scheduled: {0}", job.Name)
        End If
      Catch ex As Exception
        If Log.IsDebugEnabled Then
          Log.WarnFormat(ex, "Failed to schedule job: {0}", job.Name)
        End If
        job.Warn("Failed to schedule job.")
      End Try
    End Sub

    Public Shared Sub UnScheduleJob(job As LorroZa.Core.Jobs.Job)
      Dim key = job.GetKey()
      Try
        Scheduler.UnscheduleJob(New TriggerKey(key, GROUP_TRIGGERS))
        job.NextRunAt = Nothing
        job.SetStatus(JobStatus.OK, Nothing)
      Catch ex As Exception
        If Log.IsDebugEnabled Then
          Log.WarnFormat(ex, "Failed to unschedule job: {0}", job.Name)
        End If
        ' Unlike ScheduleJob, this passes failures to the caller, wrapped in a JobException that
        ' names the job.
        Throw New JobException(ex, "Failed to unschedule job: {0}", job.Name)
      End Try
    End Sub 'UnScheduleJob

    ''' <summary>
    ''' Removes the trigger by key alone, with no status change or error wrapping, for callers that
    ''' have no job object.
    ''' </summary>
    Public Shared Sub UnScheduleJob(key As String)
      Scheduler.UnscheduleJob(New TriggerKey(key, GROUP_TRIGGERS))
    End Sub 'UnScheduleJob

    ''' <summary>
    ''' Previews the next count run times of a job's schedule, including its start and end limits,
    ''' without touching the shared scheduler.
    ''' </summary>
    Public Shared Function GetFireTimes(job As LorroZa.Core.Jobs.Job, count As Integer) As IEnumerable(Of DateTime)
      Return JobScheduler.GetFireTimes(CreateTrigger(job), count)
    End Function

    ''' <summary>
    ''' Gives the same preview for a bare expression, with no start or end limits.
    ''' </summary>
    Public Shared Function GetFireTimes(expression As String, count As Integer) As IEnumerable(Of DateTime)
      Return JobScheduler.GetFireTimes(CreateTrigger(expression), count)
    End Function

    Public Shared Function IsLicensed() As Boolean
      Dim license = ProductRegistry.GetLicense(LorroZa.Core.Application.ProductID, False)
      If license Is Nothing Then Return False
      Dim prop = license.Product.Properties("jobs-module")
      If prop Is Nothing Then Return False
      ' A missing license, a missing jobs-module property and an unset value all count as
      ' unlicensed.
      Return prop.BooleanValue.GetValueOrDefault()
    End Function 'IsLicensed

    Public Shared Sub LicenseUpdated(productID As Guid)
      ' Updates for other products are ignored, and so is any update that arrives before Init.
      If productID <> LorroZa.Core.Application.ProductID Then Return
      SyncLock [Lock]
        If Not InitCalled Then Return
        If IsLicensed() Then
          If Log.IsDebugEnabled Then
            Log.Debug("Jobs module is now licensed.")
          End If
          Scheduler.Start(False)
        Else
          If Log.IsDebugEnabled Then
            Log.Debug("Jobs module is no longer licensed.")
          End If
          Scheduler.StandBy()
        End If
      End SyncLock
    End Sub 'LicenseUpdated

    Private Shared Function CheckSchedule(job As LorroZa.Core.Jobs.Job) As Boolean
      ' An end time already in the past means nothing can fire, so the job is warned instead of
      ' scheduled.
      If job.Schedule.EndAt.HasValue AndAlso job.Schedule.EndAt.Value < DateTime.Now Then
        job.Warn("The configured schedule will never occur.")
        Return False
      End If
      Return True
    End Function

    Private Shared Function CheckTrigger(job As LorroZa.Core.Jobs.Job, trigger As ITrigger) As Boolean
      ' Catches schedules that pass the end check but still produce no fire time, for example an
      ' end that comes before the first cron match.
      If Not JobScheduler.HasFirstFireTime(trigger) Then
        job.Warn("The configured schedule will never occur.")
        Return False
      End If
      Return True
    End Function

    Private Shared Function CreateJob(job As LorroZa.Core.Jobs.Job) As IJobDetail
      Return JobBuilder.Create(Of ScheduledJob)().WithIdentity(job.GetKey(), GROUP_JOBS).Build()
    End Function

    Private Shared Function CreateTrigger(job As LorroZa.Core.Jobs.Job) As ITrigger
      Dim jobSchedule = job.Schedule
      Dim jobKey = job.GetKey()
      Dim builder = TriggerBuilder.Create()
      builder.ForJob(jobKey, GROUP_JOBS)
      builder.WithIdentity(jobKey, GROUP_TRIGGERS)
      ' Start and end limits apply only to recurring schedules. A start in the past is left out,
      ' so the trigger starts now rather than at the old time.
      If jobSchedule.Recurrence <> Recurrence.Once Then
        If jobSchedule.StartAt.HasValue AndAlso jobSchedule.StartAt.Value > DateTime.Now Then
          builder.StartAt(New DateTimeOffset(jobSchedule.StartAt.Value))
        End If
        If jobSchedule.EndAt.HasValue Then builder.EndAt(New DateTimeOffset(jobSchedule.EndAt.Value))
      End If
      Dim schedule = CreateScheduleBuilder(jobSchedule.GetExpression())
      Return builder.WithSchedule(schedule).Build()
    End Function

    Private Shared Function CreateTrigger(expression As String) As ITrigger
      Dim builder = TriggerBuilder.Create()
      Dim schedule = CreateScheduleBuilder(expression)
      Return builder.WithSchedule(schedule).Build()
    End Function

    Private Shared Function CreateScheduleBuilder(expression As String) As IScheduleBuilder
      ' Stored expressions lack Quartz's leading seconds field, so a fixed "0 " puts every run at
      ' the start of a minute; for example, "30 2 * * ? *" becomes "0 30 2 * * ? *", which runs at
      ' 02:30:00 daily.
      Return CronScheduleBuilder.CronSchedule(String.Format("0 {0}", expression)).WithMisfireHandlingInstructionIgnoreMisfires()
    End Function

#End Region

  End Class 'JobManager

End Namespace
