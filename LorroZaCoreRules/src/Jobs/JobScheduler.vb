' Wraps one Quartz scheduler, built at construction, with blocking start, standby, shutdown,
' schedule and unschedule operations, plus static helpers that compute a trigger's fire times.
' Each asynchronous Quartz call is waited on synchronously, so callers block until it completes
' and failures surface wrapped in AggregateException. Whether jobs may run concurrently is read
' from application settings once, when the scheduler is created.
Imports System.Collections.Specialized
Imports System.Threading
Imports Sydatra.Core.Internals
Imports Sydatra.Logging
Imports Quartz
Imports Quartz.Impl
Imports Quartz.Listener
Imports Quartz.Spi

Namespace Jobs

	Friend NotInheritable Class JobScheduler

		Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of JobScheduler)()

		'============================================================================================
		'= instance
		'============================================================================================

		Private ReadOnly Scheduler As IScheduler

		''' <summary>
		''' The scheduler is created once per instance, and its concurrency limit and debug listener
		''' are fixed at this point.
		''' </summary>
		Friend Sub New()
			Me.Scheduler = CreateScheduler()
		End Sub

		'============================================================================================
		'= functions
		'============================================================================================

		Friend Sub Start(Optional ByVal delayed As Boolean = False)
			' A new Quartz scheduler starts in standby, so the standby flag doubles as the
			' not-yet-started test, and calling Start on a running scheduler only logs.
			If Not Me.Scheduler.InStandbyMode Then
				If Log.IsDebugEnabled Then
					Log.Debug("Scheduler already in started.")
				End If
			Else
				If Log.IsDebugEnabled Then
					Log.Debug("Starting scheduler ...")
				End If
				' A delayed start holds back job firing by 20 seconds.
				If delayed Then
					Me.Scheduler.StartDelayed(TimeSpan.FromSeconds(20)).Wait()
				Else
					Me.Scheduler.Start().Wait()
				End If
			End If
		End Sub

		''' <summary>
		''' Pauses trigger firing without removing jobs, and a repeated call only logs because of
		''' the standby check.
		''' </summary>
		Friend Sub StandBy()
			If Me.Scheduler.InStandbyMode Then
				If Log.IsDebugEnabled Then
					Log.Debug("Scheduler already in standby mode.")
				End If
			Else
				If Log.IsDebugEnabled Then
					Log.Debug("Setting scheduler to standby mode ...")
				End If
				Me.Scheduler.Standby().Wait()
			End If
		End Sub

		''' <summary>
		''' With wait True, Shutdown blocks until running jobs finish, and a Quartz scheduler that
		''' has been shut down cannot be started again.
		''' </summary>
		Friend Sub Shutdown(ByVal wait As Boolean)
			If Log.IsDebugEnabled Then
				Log.Debug("Shutting down scheduler ...")
			End If
			Me.Scheduler.Shutdown(wait).Wait()
		End Sub

		Friend Function ScheduleJob(ByVal detail As IJobDetail, ByVal trigger As ITrigger) As Boolean
			' An existing trigger key means the job was scheduled before, so only its trigger is
			' replaced and the passed detail is not applied; otherwise the detail and trigger are
			' added together. The result is always True, and failures escape as exceptions.
			If Me.Scheduler.CheckExists(trigger.Key).Result Then
				If Log.IsDebugEnabled Then
					Log.DebugFormat("Rescheduling job: {0}", detail.Key)
				End If
				Me.Scheduler.RescheduleJob(trigger.Key, trigger).Wait()
			Else
				If Log.IsDebugEnabled Then
					Log.DebugFormat("Scheduling job: {0}", detail.Key)
				End If
				Me.Scheduler.ScheduleJob(detail, trigger).Wait()
			End If
			Return True
		End Function

		Friend Function UnscheduleJob(ByVal key As TriggerKey) As Boolean
			' The flag is False when no trigger had this key, but the debug line is written either
			' way.
			Dim flag = Me.Scheduler.UnscheduleJob(key).Result
			If Log.IsDebugEnabled Then
				Log.DebugFormat("Job unscheduled: {0}", key)
			End If
			Return flag
		End Function

		Friend Shared Function GetFirstFireTime(ByVal trigger As ITrigger) As Date?
			' Computes the first fire time with no calendar, and the cast fails for triggers that
			' do not implement IOperableTrigger. The UTC offset result is converted to local time.
			Dim value = DirectCast(trigger, IOperableTrigger).ComputeFirstFireTimeUtc(Nothing)
			If Not value.HasValue Then
				Return Nothing
			End If
			Return value.Value.LocalDateTime
		End Function

		Friend Shared Function HasFirstFireTime(ByVal trigger As ITrigger) As Boolean
			Return GetFirstFireTime(trigger).HasValue
		End Function

		Private Shared Function CreateScheduler() As IScheduler
			' The listener is attached only when debug logging is on at creation time, so enabling
			' debug later adds no started or standby messages.
			Dim instance = CreateSchedulerFactory().GetScheduler().Result
			If Log.IsDebugEnabled Then
				instance.ListenerManager.AddSchedulerListener(New SchedulerListener())
			End If
			Return instance
		End Function

		Private Shared Function CreateSchedulerFactory() As StdSchedulerFactory
			Dim config As New NameValueCollection()
			' Unless the setting is present and true, the thread pool is limited to one concurrent
			' job and jobs fire one after another; otherwise the factory defaults apply.
			If Not IsConcurrencyAllowed() Then
				config.Add("quartz.threadPool.maxConcurrency", "1")
			End If
			Return New StdSchedulerFactory(config)
		End Function

		Private Shared Function IsConcurrencyAllowed() As Boolean
			Return AppSettings.GetBoolean("Scheduler.Concurrency.Allowed", False)
		End Function

		''' <summary>
		''' Logs scheduler state changes, then returns the base implementation's task.
		''' </summary>
		Private NotInheritable Class SchedulerListener
			Inherits SchedulerListenerSupport

			Public Overrides Function SchedulerStarted(Optional ByVal token As CancellationToken = Nothing) As Task
				Log.Debug("Scheduler started.")
				Return MyBase.SchedulerStarted(token)
			End Function

			Public Overrides Function SchedulerInStandbyMode(Optional ByVal token As CancellationToken = Nothing) As Task
				Log.Debug("Scheduler in standby mode.")
				Return MyBase.SchedulerInStandbyMode(token)
			End Function

		End Class

		''' <summary>
		''' Computes count fire times from the trigger's own schedule and yields only those at or
		''' after now, captured when enumeration starts, so fewer than count can come back. With
		''' count 5 and two times already past, three dates are yielded.
		''' </summary>
		Friend Shared Iterator Function GetFireTimes(ByVal trigger As ITrigger, ByVal count As Integer) As IEnumerable(Of Date)
			Dim otrigger = DirectCast(trigger, IOperableTrigger)
			Dim startTime = Date.Now
			For Each dt In TriggerUtils.ComputeFireTimes(otrigger, Nothing, count)
				Dim sdate = dt.LocalDateTime
				If sdate >= startTime Then
					Yield sdate
				End If
			Next
		End Function

	End Class

End Namespace
