Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services
Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Rules.Jobs
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Jobs

Namespace Services.Jobs

    ''' <summary>
    ''' This service allows a client to manage scheduled jobs and their events. The jobs module is a
    ''' licensed feature: every operation but IsLicensed answers NotLicensed without a licence.
    ''' </summary>
    Friend NotInheritable Class JobService
        Inherits ServiceHost(Of IJobService, JobService)
        Implements IJobService

#Region " License "

        <ServiceOperation()>
        Friend Function IsLicensed() As ServiceResponse(Of Boolean) Implements IJobService.IsLicensed
            Return New ServiceResponse(Of Boolean)(JobManager.IsLicensed())
        End Function

#End Region

#Region " Jobs "

        ''' <summary>
        ''' A job run once at the next full hour, with the default Run As user.
        ''' </summary>
        <SessionOperation()>
        Friend Function NewJob() As ServiceResponse(Of JobDTO) Implements IJobService.NewJob
            CheckLicense()

            ' Adding the next hour to midnight today gives the top of the next hour, rolling over
            ' at day's end. At 14:35 this gives 15:00 today, and at 23:10 it gives 00:00 tomorrow,
            ' with Year, Month and Day taken from the rolled-over value.
            Dim at = Date.Today.AddHours(Date.Now.Hour + 1)
            Dim job As New JobDTO()
            ' RunAs stays unset, and a blank RunAs takes this default. RunAsDefault only shows the
            ' client which user that is.
            job.RunAsDefault = SystemSetting.GetStringValue(SETTING_RUN_AS)
            job.Schedule = New JobScheduleDTO() With {.Recurrence = Recurrence.Once, .Year = at.Year, .Month = at.Month, .Day = at.Day, .Hour = at.Hour, .Minute = 0}

            Return New ServiceResponse(Of JobDTO)(job)
        End Function

        <SessionOperation()>
        Friend Function AddJob(src As AddJobDTO) As ServiceResponse(Of Guid?) Implements IJobService.AddJob
            CheckLicense()

            ' A failing check in ValidateName or SetJob throws before Persist, so a rejected
            ' request stores nothing. Reschedule comes after Persist, so the scheduler is handed a
            ' stored job.
            Dim job As New Job(ValidateName(src.Name), src.Description)
            SetJob(job, src.RunAs, src.NotifyOnError, src.NotifyOnSuccess, src.ScriptID, src.Schedule)
            job.Persist()
            Reschedule(job)

            Return New ServiceResponse(Of Guid?)(job.Id)
        End Function

        <SessionOperation()>
        Friend Function DeleteJobs(req As DeleteJobsRequest) As ServiceResponse(Of TaskDTO) Implements IJobService.DeleteJobs
            CheckLicense()
            ' Deletion runs as a task, and the response carries that task rather than a count of
            ' deleted jobs.
            Return New ServiceResponse(Of TaskDTO)(DeleteJobsTask.Run(req))
        End Function

        <SessionOperation()>
        Friend Function LoadJob(jobID As Guid) As ServiceResponse(Of JobDTO) Implements IJobService.LoadJob
            CheckLicense()
            Return New ServiceResponse(Of JobDTO)(ToJobDTO(LoadJobX(jobID)))
        End Function

        <SessionOperation()>
        Friend Function SaveJob(src As JobDTO) As ServiceResponse Implements IJobService.SaveJob
            CheckLicense()

            ' An unknown ID fails with JobNotFound before any field is validated.
            Dim job = LoadJobX(src.ID)
            job.Name = ValidateName(src.Name)
            job.Description = src.Description
            SetJob(job, src.RunAs, src.NotifyOnError, src.NotifyOnSuccess, src.ScriptID, src.Schedule)
            ' Reschedule runs after SetJob, so the trigger follows the new schedule and the job's
            ' current Enabled state.
            Reschedule(job)

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function RunJob(jobID As Guid) As ServiceResponse(Of TaskDTO) Implements IJobService.RunJob
            CheckLicense()
            ' The load is done only for its JobNotFound check. Its result is discarded and the
            ' task gets just the ID.
            LoadJobX(jobID)
            Return New ServiceResponse(Of TaskDTO)(OnDemandTask.Run(jobID))
        End Function

        <SessionOperation()>
        Friend Function SetPaused(req As SetPausedRequest) As ServiceResponse Implements IJobService.SetPaused
            CheckLicense()

            ' ToList loads every requested ID before the loop starts, so one unknown ID throws
            ' JobNotFound and no job is paused. With All set, JobIDs is not read.
            Dim jobs As IEnumerable(Of Job) = If(req.All, Job.List(), req.JobIDs.Select(Function(id) LoadJobX(id)).ToList())
            For Each job In jobs
                ' Each job is rescheduled right after its Paused flag changes, so its trigger is
                ' rebuilt or dropped to match.
                job.Schedule.Paused = req.Paused
                Reschedule(job)
            Next

            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' The job's latest events first (all of them without NumEvents), and its next fire times
        ''' (none without NumFireTimes, or while the job has no trigger).
        ''' </summary>
        <SessionOperation()>
        Friend Function GetJobData(req As JobDataRequest) As ServiceResponse(Of JobDataDTO) Implements IJobService.GetJobData
            CheckLicense()

            Dim job = LoadJobX(req.JobID)
            Dim query = JobEvent.GetQuery("JobEvent.ListByJob").SetParameter("jobID", job.Id)
            ' Without NumEvents the query has no row limit.
            If req.NumEvents.HasValue Then query.SetMaxResults(req.NumEvents.Value)

            Dim data As New JobDataDTO()
            data.History = New JobHistoryCollection(query.List(Of JobEvent)().Select(
                Function(e) New JobHistoryDTO() With {.EventID = e.Id, .Icon = GetIcon(e.Status), .DateStarted = e.DateStarted}))
            data.FireTimes = New DateCollection()
            ' Both conditions must hold. A disabled job, or a request without NumFireTimes,
            ' returns an empty FireTimes collection rather than Nothing.
            If req.NumFireTimes.HasValue AndAlso job.Enabled Then data.FireTimes.AddRange(JobManager.GetFireTimes(job, req.NumFireTimes.Value))

            Return New ServiceResponse(Of JobDataDTO)(data)
        End Function

#End Region

#Region " Events "

        <SessionOperation()>
        Friend Function GetJobEvent(eventID As Guid) As ServiceResponse(Of JobEventDTO) Implements IJobService.GetJobEvent
            CheckLicense()

            Dim src = JobEvent.Load(eventID)
            ' Events are loaded directly, with no check on their job, so an unknown event answers
            ' EventNotFound.
            If src Is Nothing Then Throw New ServiceException(IJobService.Error.EventNotFound, "Job event not found.")

            ' A job without a script gives a null ScriptName rather than an error.
            Dim script = src.Job.Script
            Dim dto As New JobEventDTO() With {
                .JobID = src.Job.Id,
                .JobName = src.Job.Name,
                .ScriptName = If(script Is Nothing, Nothing, script.Name),
                .RunAs = src.RunAs,
                .InitiatedBy = src.InitiatedBy,
                .DateStarted = src.DateStarted,
                .DateCompleted = src.DateCompleted,
                .Status = src.Status,
                .Message = src.Message,
                .Details = src.Details,
                .NotificationDetails = src.NotificationDetails,
                .Alerts = SplitLines(src.Alerts),
                .Errors = SplitLines(src.Errors)}
            ' The flags come from the split lists, so empty or missing Alerts or Errors text gives
            ' False.
            dto.HasAlerts = dto.Alerts.Count > 0
            dto.HasErrors = dto.Errors.Count > 0

            Return New ServiceResponse(Of JobEventDTO)(dto)
        End Function

        ''' <summary>
        ''' Deletes the events of every job started before the scope's bound; answers how many.
        ''' </summary>
        <SessionOperation()>
        Friend Function DeleteJobEvents(req As DeleteEventsRequest) As ServiceResponse(Of Integer) Implements IJobService.DeleteJobEvents
            CheckLicense()

            Dim before As Date
            ' An unrecognised scope falls to Date.Now, which removes every event started before
            ' this moment.
            Select Case req.Scope
                Case DeleteEventsScope.OlderThanOneHour : before = Date.Now.AddHours(-1)
                Case DeleteEventsScope.OlderThanOneDay : before = Date.Now.AddDays(-1)
                Case DeleteEventsScope.OlderThanOneWeek : before = Date.Now.AddDays(-7)
                ' AddMonths clamps to the target month's last day when the current day does not
                ' exist there.
                Case DeleteEventsScope.OlderThanOneMonth : before = Date.Now.AddMonths(-1)
                Case DeleteEventsScope.OlderThanOneYear : before = Date.Now.AddYears(-1)
                Case Else : before = Date.Now
            End Select

            ' ExecuteUpdate returns the number of rows the delete touched, and that number is
            ' answered as is.
            Dim count = JobEvent.GetQuery("JobEvent.DeleteBefore").SetParameter("date", before).ExecuteUpdate()
            Return New ServiceResponse(Of Integer)(count)
        End Function

#End Region

#Region " Helpers "

        ''' <summary>
        ''' NewJob and ToJobDTO both read this setting, which fills RunAsDefault.
        ''' </summary>
        Private Const SETTING_RUN_AS As String = "jobs.default.run.as"

        Private Shared Sub CheckLicense()
            If Not JobManager.IsLicensed() Then Throw New ServiceException(IJobService.Error.NotLicensed, "Jobs module not licensed.")
        End Sub

        Private Shared Function LoadJobX(jobID As Guid) As Job
            Dim found = Job.Load(jobID)
            If found Is Nothing Then Throw New ServiceException(IJobService.Error.JobNotFound, "Job not found.")
            Return found
        End Function

        ''' <summary>
        ''' A job with a trigger gets it (re)built; any other loses the one it had.
        ''' </summary>
        Private Shared Sub Reschedule(job As Job)
            If job.Enabled Then
                JobManager.ScheduleJob(job)
            Else
                JobManager.UnScheduleJob(job)
            End If
        End Sub

        Private Shared Function ValidateName(name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Throw New ServiceException(IJobService.Error.InvalidName, "Name is required.")
            ' The name is trimmed before the length check, so surrounding spaces don't count
            ' toward the 256 characters, and the trimmed form is what gets stored.
            name = name.Trim()
            If name.Length > 256 Then Throw New ServiceException(IJobService.Error.InvalidName, "Name cannot exceed 256 characters.")
            Return name
        End Function

        ''' <summary>
        ''' The Run As user, as the runs require it (active, full licence); blank takes the default.
        ''' </summary>
        Private Shared Function ValidateRunAs(name As String) As String
            ' Nothing is stored for a blank Run As. The default is then shown only through
            ' RunAsDefault.
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            name = name.Trim()
            ' The checks run in order: existence, then active, then full licence. The first one
            ' that fails decides the error, and the trimmed input is returned, not the user's
            ' stored spelling.
            Dim user = LorroZa.Core.Security.User.LoadByName(name)
            If user Is Nothing Then Throw New ServiceException(IJobService.Error.InvalidRunAs, "User not found.")
            If Not user.IsActive Then Throw New ServiceException(IJobService.Error.InvalidRunAs, "User must be active.")
            If user.LicenseType <> LorroZa.Services.Security.UserLicenseType.Full Then Throw New ServiceException(IJobService.Error.InvalidRunAs, "User requires a full license.")
            Return name
        End Function

        ''' <summary>
        ''' A user or group to notify; blank notifies no one.
        ''' </summary>
        Private Shared Function ValidateNotify(name As String, code As IJobService.Error) As String
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            name = name.Trim()
            ' The caller passes the error code, so the client can tell whether the error or the
            ' success recipient failed.
            If Identity.Load(name) Is Nothing Then Throw New ServiceException(code, "User or group not found: {0}", name)
            Return name
        End Function

        Private Shared Sub SetJob(job As Job, runAs As String, onError As String, onSuccess As String, scriptID As Guid?, src As JobScheduleDTO)
            ' Fields are validated one by one in this order, and the first failure throws. Fields
            ' assigned before that failure stay changed on the job object.
            job.RunAs = ValidateRunAs(runAs)
            job.NotifyOnError = ValidateNotify(onError, IJobService.Error.InvalidOnError)
            job.NotifyOnSuccess = ValidateNotify(onSuccess, IJobService.Error.InvalidOnSuccess)

            Dim script = If(scriptID.HasValue, RuleScript.Load(scriptID.Value), Nothing)
            ' A missing scriptID and an unknown one both answer ScriptNotFound, so every job must
            ' have a script.
            If script Is Nothing Then Throw New ServiceException(IJobService.Error.ScriptNotFound, "Rule Script not found.")
            job.Script = script

            job.Schedule = ToSchedule(src)
            ' The summary is rebuilt only after the whole schedule has passed ToSchedule.
            job.Schedule.UpdateSummary(JobExpressions.Load())
        End Sub

        ''' <summary>
        ''' Checks the parts that the schedule's recurrence uses, and keeps only those.
        ''' </summary>
        Private Shared Function ToSchedule(src As JobScheduleDTO) As JobSchedule
            If src Is Nothing Then Throw New ServiceException(IJobService.Error.InvalidSchedule, "Schedule is required.")
            If Not [Enum].IsDefined(GetType(Recurrence), src.Recurrence) Then Throw New ServiceException(IJobService.Error.InvalidSchedule, "Invalid recurrence.")
            ' An EndAt equal to StartAt is rejected. Either bound alone is accepted unchecked.
            If src.StartAt.HasValue AndAlso src.EndAt.HasValue AndAlso src.EndAt.Value <= src.StartAt.Value Then Throw New ServiceException(IJobService.Error.InvalidEndAt, "End At must be later than Start At.")

            ' These four values are always copied. The date and time parts below are copied only
            ' when the recurrence uses them, so any others sent are dropped.
            Dim dest As New JobSchedule() With {.Paused = src.Paused, .StartAt = src.StartAt, .EndAt = src.EndAt, .Recurrence = src.Recurrence}
            ' Recurrence runs from Once to Daily with an hour, to Hourly with a minute.
            Dim r = src.Recurrence
            ' Only Once needs a year, from 2020 up to a hundred years past the current year.
            If r = Recurrence.Once Then dest.Year = Check(src.Year, 2020, Date.Now.Year + 100, IJobService.Error.InvalidYear, "Year")
            If r = Recurrence.Once OrElse r = Recurrence.Yearly Then dest.Month = Check(src.Month, 1, 12, IJobService.Error.InvalidMonth, "Month")
            If r = Recurrence.Once OrElse r = Recurrence.Yearly OrElse r = Recurrence.Monthly Then
                ' Once checks the day against its real year and month, so February of a non-leap
                ' year allows 28. Yearly has no year, so the default leap year 2000 allows
                ' February 29. Monthly has no month, so 31 is allowed.
                Dim days = If(dest.Month.HasValue, Date.DaysInMonth(dest.Year.GetValueOrDefault(2000), dest.Month.Value), 31)
                dest.Day = Check(src.Day, 1, days, IJobService.Error.InvalidDay, "Day")
            End If
            If r = Recurrence.Weekly Then
                Dim days = CInt(src.Days.GetValueOrDefault())
                ' Days must lie between 1 and &H7F. A missing value reads as 0 and fails with the
                ' at-least-one-day message.
                If days <= 0 OrElse days > &H7F Then Throw New ServiceException(IJobService.Error.InvalidDays, "At least one day of the week is required.")
                dest.Days = src.Days
            End If
            ' The <= comparisons depend on the order of the Recurrence values described above.
            If r <= Recurrence.Daily Then dest.Hour = Check(src.Hour, 0, 23, IJobService.Error.InvalidHour, "Hour")
            ' Check throws on a missing value, so .Value always has one here.
            If r <= Recurrence.Hourly Then dest.Minute = Check(src.Minute, 0, 59, IJobService.Error.InvalidMinute, "Minute").Value
            ' Increment is optional. When it is absent it stays unset, and when it is given it
            ' must be 1 to 23.
            If r = Recurrence.Hourly AndAlso src.Increment.HasValue Then dest.Increment = Check(src.Increment, 1, 23, IJobService.Error.InvalidIncrement, "Increment")
            If r = Recurrence.Custom Then
                Try
                    ' Any exception from the validator is reported as InvalidExpression, using the
                    ' validator's own message.
                    dest.Expression = ExpressionValidator.Validate(src.Expression)
                Catch ex As Exception
                    Throw New ServiceException(IJobService.Error.InvalidExpression, ex.Message)
                End Try
            End If

            Return dest
        End Function

        Private Shared Function Check(value As Integer?, min As Integer, max As Integer, code As IJobService.Error, name As String) As Integer?
            ' A missing value fails the same way as an out-of-range one. For example, Hour 24
            ' gives "Hour must be between 0 and 23."
            If Not value.HasValue OrElse value.Value < min OrElse value.Value > max Then Throw New ServiceException(code, "{0} must be between {1} and {2}.", name, min, max)
            Return value
        End Function

        Private Shared Function ToJobDTO(src As Job) As JobDTO
            Dim script = src.Script
            Dim s = src.Schedule
            ' The CType makes the If yield a null Guid? for a missing script, not Guid.Empty. A
            ' missing CreatedDate becomes Date.MinValue.
            Return New JobDTO() With {
                .ID = src.Id,
                .Name = src.Name,
                .Description = src.Description,
                .RunAs = src.RunAs,
                .RunAsDefault = SystemSetting.GetStringValue(SETTING_RUN_AS),
                .NotifyOnError = src.NotifyOnError,
                .NotifyOnSuccess = src.NotifyOnSuccess,
                .ScriptID = If(script Is Nothing, CType(Nothing, Guid?), script.Id),
                .ScriptName = If(script Is Nothing, Nothing, script.Name),
                .LastRunAt = src.LastRunAt,
                .NextRunAt = src.NextRunAt,
                .Status = src.Status,
                .Message = src.Message,
                .Schedule = New JobScheduleDTO() With {
                    .Paused = s.Paused, .StartAt = s.StartAt, .EndAt = s.EndAt, .Summary = s.Summary, .Recurrence = s.Recurrence,
                    .Year = s.Year, .Month = s.Month, .Day = s.Day, .Hour = s.Hour, .Minute = s.Minute,
                    .Days = s.Days, .Increment = s.Increment, .Expression = s.Expression},
                .CreatedBy = src.CreatedBy,
                .CreatedDate = src.CreatedDate.GetValueOrDefault(),
                .ChangedBy = src.ChangedBy,
                .ChangedDate = src.ChangedDate}
        End Function

        Private Shared Function GetIcon(status As JobEventStatus) As String
            Select Case status
                Case JobEventStatus.Failure : Return "sign_forbidden.png"
                Case JobEventStatus.Warning : Return "sign_warning.png"
                ' Every status other than Failure and Warning, including any value added later,
                ' gets the OK icon.
                Case Else : Return "button_ok.png"
            End Select
        End Function

        Private Shared Function SplitLines(text As String) As StringCollection
            ' Only null or empty text gives an empty list. Whitespace-only text becomes a one-item
            ' list.
            If String.IsNullOrEmpty(text) Then Return New StringCollection()
            ' Only CRLF splits lines, and empty entries are kept. "a" CRLF CRLF "b" yields three
            ' items, the middle one empty, and a trailing CRLF adds an empty last item.
            Return New StringCollection(text.Split({vbCrLf}, StringSplitOptions.None))
        End Function

#End Region

    End Class

End Namespace
