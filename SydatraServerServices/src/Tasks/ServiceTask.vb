Imports System.Threading
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Tasks
Imports Sydatra.Logging
Imports Sydatra.Services.Tasks

Namespace Tasks
	''' <summary>
	''' Represents a task that can report its progress and messages.
	''' </summary>
	Public MustInherit Class ServiceTask
		''' <summary>
		''' The default wait for an alert reply, in milliseconds (one minute).
		''' </summary>
		Private Const ALERT_TIMEOUT As Integer = 60000

		''' <summary>
		''' Shared by all tasks and locked on itself. Entries stay for 20 seconds after a task ends.
		''' </summary>
		Private Shared ReadOnly Tasks As New Dictionary(Of Guid, ServiceTask)
		''' <summary>
		''' Maps a SyncTaskID to the Id of the task holding it. A key is present only while a task
		''' of that kind runs.
		''' </summary>
		Private Shared ReadOnly TaskLocks As New Dictionary(Of String, Guid)

		Protected ReadOnly Id As Guid = Guid.NewGuid()
		Private Complete As Boolean = False

		Protected Failed As Boolean = False
		Protected [Exception] As Exception

		Private Alert As TaskAlertDTO
		Private AlertTime As DateTime?
		Private AlertTimeout As Integer

		Private Reply As TaskReplyDTO
		Private LastAction As String

		Private ReadOnly Messages As New List(Of TaskMessageDTO)
		Private ReadOnly StatusLock As New Object
		Private StepCount As Integer = 0
		Private StepIndex As Integer = 0
		''' <summary>
		''' Not thread-safe. AddAction and ExecuteActions must be called from the task's own thread.
		''' </summary>
		Private ReadOnly TaskActions As New Lazy(Of List(Of Action))(False)

		''' <summary>
		''' Gets the log.
		''' </summary>
		Protected ReadOnly Log As ILog = LogManager.GetLogger(Me)

		''' <summary>
		''' Gets a value indicating whether tasks run synchronous.
		''' A synchronous task will run after all other <see cref="SyncTaskID" /> tasks are completed.
		''' </summary>
		Protected Overridable ReadOnly Property SyncTask As Boolean
			Get
				Return True
			End Get
		End Property

		''' <summary>
		''' Gets the unique identifier used to determine if a task should run synchronously.
		''' </summary>
		Protected Overridable ReadOnly Property SyncTaskID As String
			Get
				' By default only tasks of the same class wait for each other. Overriding this
				' groups other types together.
				Return TaskType.FullName
			End Get
		End Property

		''' <summary>
		''' Gets the type of the task.
		''' </summary>
		Protected Overridable ReadOnly Property TaskType As Type
			Get
				Return Me.GetType()
			End Get
		End Property

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		Protected Sub New()
		End Sub

		''' <summary>
		''' Gets the task with the specified <paramref name="taskID" />.
		''' </summary>
		''' <typeparam name="T">The type of task.</typeparam>
		''' <param name="taskID">The identifier.</param>
		Public Shared Function GetTask(Of T As ServiceTask)(taskID As Guid) As T
			' Returns Nothing both when the Id is unknown and when the task is of another type.
			Return TryCast(GetTask(taskID), T)
		End Function

		''' <summary>
		''' Gets the task with the specified <paramref name="taskID" />.
		''' </summary>
		''' <param name="taskID">The identifier.</param>
		Public Shared Function GetTask(taskID As Guid) As ServiceTask
			Dim task As ServiceTask = Nothing

			SyncLock Tasks
				Tasks.TryGetValue(taskID, task)
			End SyncLock

			Return task
		End Function

		''' <summary>
		''' Returns a value that determines if the task with the specified <paramref name="taskID" /> is running.
		''' </summary>
		''' <param name="taskID">The identifier.</param>
		Public Shared Function IsTaskActive(taskID As Guid) As Boolean
			Dim task As ServiceTask = GetTask(taskID)

			If task Is Nothing Then
				Return False
			End If

			SyncLock task.StatusLock
				' Before the task is registered, or once it is dropped 20 seconds after ending,
				' this returns False.
				Return Not task.Complete
			End SyncLock
		End Function

		''' <summary>
		''' Gets a value that represents the current status.
		''' </summary>
		Public Function GetTaskStatus() As TaskStatusDTO
			Dim status = New TaskStatusDTO()

			SyncLock StatusLock
				' Get alert
				If Alert IsNot Nothing Then
					' This is the time left to reply. With the default 60000 it starts at 57000
					' and is 47000 ten seconds later. It goes below zero in the last 3 seconds
					' before the wait ends.
					Alert.Timeout = AlertTimeout - CInt((DateTime.Now - AlertTime.Value).TotalMilliseconds)
					status.Alert = Alert
				End If

				' Get basic status information
				status.Complete = Complete
				status.Failed = Failed
				status.LastAction = If(LastAction, String.Empty)

				' Get messages
				status.Messages.AddRange(Messages)

				' Get percent complete
				status.PercentComplete = GetPercentComplete()

				' Clear messages
				Messages.Clear()

				' Messages were copied and cleared above, so each message reaches one status call
				' only. A failing override is logged, and the status is still returned.
				Try
					' This runs while StatusLock is held.
					OnTaskStatus(status)
				Catch ex As Exception
					Log.Error("OnGetTaskStatus failed!", ex)
				End Try
			End SyncLock

			Return status
		End Function

		''' <summary>
		''' Sends a <see cref="TaskReplyDTO" /> to the task's <see cref="RaiseAlert" /> method.
		''' </summary>
		''' <param name="reply">The reply.</param>
		Public Function NotifyTask(reply As TaskReplyDTO) As Boolean
			SyncLock StatusLock
				' RaiseAlert clears Reply when it starts, so a reply sent before an alert is
				' raised is lost.
				Alert = Nothing
				Me.Reply = reply
				Monitor.Pulse(StatusLock)
			End SyncLock
			Return True
		End Function

		''' <summary>
		''' Increases the step count by an amount represented by <paramref name="count" />.
		''' </summary>
		''' <param name="count">The amount to increase the step count by.</param>
		Public Function AddSteps(count As Integer) As Integer
			' A count of zero or less leaves the step count unchanged.
			If count > 0 Then
				StepCount += count

				If Log.IsTraceEnabled Then
					Log.TraceFormat("STEPS = {0} [{1}%]", StepCount, GetPercentComplete())
				End If
			End If

			Return StepCount
		End Function

		''' <summary>
		''' Increases the step index by an amount represented by <paramref name="count" />.
		''' </summary>
		''' <param name="count">The amount to increase the step index by.</param>
		Public Function NextStep(Optional count As Integer = 1) As Integer
			If count <= 0 Then
				Return StepIndex
			End If

			StepIndex += count

			' Make sure we don't get in front of our last step
			If StepIndex > StepCount Then
				' The index never passes the step count, so the percentage stops at 100.
				StepIndex = StepCount
			End If

			If Log.IsTraceEnabled Then
				Log.TraceFormat("INDEX = {0} [{1}%]", StepIndex, GetPercentComplete())
			End If

			Return StepIndex
		End Function


		''' <summary>
		''' Adds an informational message.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Sub AddInfo(format As String, ParamArray args() As Object)
			AddMessage(CreateInfo(format, args))
		End Sub

		''' <summary>
		''' Adds a warning message.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Sub AddWarn(format As String, ParamArray args() As Object)
			AddMessage(CreateWarn(format, args))
		End Sub

		''' <summary>
		''' Adds an error message.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Sub AddError(format As String, ParamArray args() As Object)
			AddMessage(CreateError(format, args))
		End Sub

		''' <summary>
		''' Adds a <see cref="TaskMessageDTO" /> to the status.
		''' </summary>
		''' <param name="msg">The message.</param>
		Public Sub AddMessage(msg As TaskMessageDTO)
			SyncLock StatusLock
				Messages.Add(msg)
			End SyncLock
		End Sub

		''' <summary>
		''' Creates an informational <see cref="TaskMessageDTO" />.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Function CreateInfo(format As String, ParamArray args() As Object) As TaskMessageDTO
			Return New TaskMessageDTO(TaskMessageLevel.Info, format, args)
		End Function

		''' <summary>
		''' Creates a warning <see cref="TaskMessageDTO" />.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Function CreateWarn(format As String, ParamArray args() As Object) As TaskMessageDTO
			Return New TaskMessageDTO(TaskMessageLevel.Warn, format, args)
		End Function

		''' <summary>
		''' Creates an error <see cref="TaskMessageDTO" />.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Function CreateError(format As String, ParamArray args() As Object) As TaskMessageDTO
			Return New TaskMessageDTO(TaskMessageLevel.Error, format, args)
		End Function

		''' <summary>
		''' Fails the task with the specified message.
		''' </summary>
		''' <param name="fmt">The format of the message.</param>
		''' <param name="args">The arguments.</param>
		Public Sub FailTask(fmt As String, ParamArray args() As Object)
			Throw New TaskException(fmt, args)
		End Sub

		''' <summary>
		''' Sets the current action.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Sub SetAction(format As String, ParamArray args() As Object)
			Dim msg = String.Format(format, args)

			SyncLock StatusLock
				LastAction = msg
			End SyncLock
		End Sub

		''' <summary>
		''' Sets an informational message and adds it to the status.
		''' </summary>
		''' <param name="format">The format.</param>
		''' <param name="args">The arguments.</param>
		Public Sub SetInfo(format As String, ParamArray args() As Object)
			Dim info = CreateInfo(format, args)

			SyncLock StatusLock
				' The action and the message are set under one lock, so a status call sees both or
				' neither.
				LastAction = info.Message
				Messages.Add(info)
			End SyncLock
		End Sub

		''' <summary>
		''' Adds an <see cref="Action" /> to be executed when <see cref="ExecuteActions" /> is called.
		''' </summary>
		''' <param name="action">The action.</param>
		Protected Sub AddAction(action As Action)
			TaskActions.Value.Add(action)
		End Sub

		''' <summary>
		''' Executes the queued <see cref="Action" />.
		''' </summary>
		Protected Sub ExecuteActions()
			If TaskActions.IsValueCreated Then
				' Each queued action counts as one step, and the step advances after the action
				' runs. If an action throws, the remaining ones are skipped and the queue is kept.
				AddSteps(TaskActions.Value.Count)
				For Each action In TaskActions.Value
					action.Invoke()
					NextStep()
				Next
				TaskActions.Value.Clear()
			End If
		End Sub

		''' <summary>
		''' Returns the percent complete.
		''' </summary>
		Protected Function GetPercentComplete() As Integer
			' A finished task that did not fail shows 100 whatever its steps say.
			If Complete AndAlso Not Failed Then
				Return 100
			End If

			If StepCount > 0 Then
				If StepIndex >= StepCount Then
					Return 100
				Else
					' Integer division rounds down, so 2 of 3 steps gives 66.
					Return (StepIndex * 100) \ StepCount
				End If
			End If

			Return 0
		End Function

		''' <summary>
		''' Called after the task is completed.
		''' </summary>
		Protected Overridable Sub OnTaskComplete()
		End Sub

		''' <summary>
		''' Called when the task status is requested.
		''' </summary>
		''' <param name="status">The status.</param>
		Protected Overridable Sub OnTaskStatus(status As TaskStatusDTO)
		End Sub

		''' <summary>
		''' Runs the specified task.
		''' </summary>
		''' <param name="task">The task.</param>
		''' <param name="state">The state object.</param>
		Protected Sub RunTask(task As WaitCallback, state As Object)
			' Register the task
			SyncLock Tasks
				' The task is registered before it starts, so it can be queried while it waits for
				' its turn.
				Tasks(Id) = Me
			End SyncLock

			' Start the task
			TaskManager.StartTask(Sub()
									  Try
										  ' Initialize the task
										  BeginTask()

										  ' Call the task callback
										  task(state)
									  Catch ex As TaskException
										  ' A TaskException (see FailTask) records only its
										  ' message. Other exceptions are also logged and kept in
										  ' Exception.
										  TaskFailed(ex.Message)
									  Catch ex As Exception
										  ' Could not complete the task successfully
										  TaskFailed(ex)
									  Finally
										  ' This always runs, so the sync slot is released even
										  ' when the task fails.
										  EndTask()
									  End Try
								  End Sub, False)
		End Sub

		''' <summary>
		''' Raises an alert and waits for a response.
		''' </summary>
		''' <param name="alert">The alert.</param>
		''' <param name="timeout">The amount of time in milliseconds to wait for a response before the operation times out.</param>
		Protected Function RaiseAlert(alert As TaskAlertDTO, Optional timeout As Integer = ALERT_TIMEOUT) As TaskReplyDTO
			SyncLock StatusLock
				Me.Alert = alert
				AlertTime = DateTime.Now
				' 95% of the wait is reported, so 60000 becomes 57000. The reported time runs out
				' before the task stops waiting.
				AlertTimeout = timeout - timeout \ 20
				Reply = Nothing

				' Waiting releases StatusLock, so NotifyTask and GetTaskStatus can run meanwhile.
				' On timeout without a reply this returns Nothing.
				Monitor.Wait(StatusLock, timeout)

				Me.Alert = Nothing

				Return Reply
			End SyncLock
		End Function

		''' <summary>
		''' Converts an object to a serialized JSON string.
		''' </summary>
		''' <param name="obj">The object to be converted.</param>
		Protected Function ToJSON(obj As Object) As String
			Return ContractSerializer.ToJSON(obj, False)
		End Function

		''' <summary>
		''' Begins the task.
		''' </summary>
		Private Sub BeginTask()
			If SyncTask Then
				Dim delay As Integer = 0

				' While the task waits, a made-up 100-step progress lets the percentage move.
				StepCount = 100
				StepIndex = 0

				Do
					SyncLock TaskLocks
						' Whichever waiting task checks first gets the slot; there is no queue
						' order.
						If Not TaskLocks.ContainsKey(SyncTaskID) Then
							TaskLocks(SyncTaskID) = Id
							Exit Do
						End If
					End SyncLock

					SyncLock StatusLock
						' Update status
						If delay > 0 Then
							' Only the first pass adds a message. Later passes just update the
							' action with the retry count.
							SetAction(My.Resources.TASK_PENDING_RETRY, delay)
						Else
							SetAction(My.Resources.TASK_PENDING)
							AddInfo(My.Resources.TASK_PENDING)
						End If

						StepIndex += 1

						' Reset the step index so it does not become out of sync.
						If StepIndex >= StepCount Then
							' The index wraps from 99 to 0, so 100% is never shown while waiting.
							StepIndex = 0
						End If
					End SyncLock

					' Pause for a bit before checking again
					System.Threading.Thread.Sleep(1000 + delay * 250)
					' The pause grows by 250 ms per retry: 1000, 1250, 1500 ms and so on, with no
					' upper limit.
					delay += 1
				Loop
			End If

			' This drops the waiting progress so the real work starts from zero steps.
			StepCount = 0
			StepIndex = 0

			SetAction(My.Resources.TASK_INITIALIZING)
			AddInfo(My.Resources.TASK_INITIALIZING)
		End Sub


		''' <summary>
		''' Ends the task.
		''' </summary>
		Private Sub EndTask()
			Try
				' This runs before Complete is set, so status still shows the task as running. A
				' failure here is only logged.
				OnTaskComplete()
			Catch ex As Exception
				Log.Error("OnTaskComplete failed!", ex)
			End Try

			If Failed Then
				AddError(My.Resources.TASK_FAILED)
				SetAction(My.Resources.TASK_FAILED)
			Else
				AddInfo(My.Resources.TASK_COMPLETE)
				SetAction(My.Resources.TASK_COMPLETE)
			End If

			' This is set after the final message is queued, so a status showing completion
			' carries that message or follows one that did.
			Complete = True

			If SyncTask Then
				SyncLock TaskLocks
					' Another waiting task of the same SyncTaskID can take the slot from here on.
					TaskLocks.Remove(SyncTaskID)
				End SyncLock
			End If

			' Remove the task, but leave the status on it for a little bit
			Task.Run(Sub()
						 ' For 20 seconds the finished task can still be found and queried. After
						 ' that, IsTaskActive returns False.
						 System.Threading.Thread.Sleep(20000)

						 SyncLock Tasks
							 Tasks.Remove(Id)
						 End SyncLock

						 GC.Collect()
					 End Sub)
		End Sub


		''' <summary>
		''' Called when the task fails without an <see cref="Exception" />.
		''' </summary>
		Private Sub TaskFailed(msg As String)
			AddError(msg)
			Failed = True
		End Sub


		''' <summary>
		''' Called when the task fails due to an <see cref="Exception" />.
		''' </summary>
		Private Sub TaskFailed(ex As Exception)
			AddError(ex.Message)
			Log.Error(My.Resources.TASK_FAILED, ex)
			[Exception] = ex
			Failed = True
		End Sub

	End Class


	''' <summary>
	''' Represents a task failure.
	''' This class cannot be inherited.
	''' </summary>
	Public NotInheritable Class TaskException
		Inherits Exception

		''' <summary>
		''' Creates a new instance.
		''' </summary>
		''' <param name="fmt">The message format.</param>
		''' <param name="args">The arguments.</param>
		Public Sub New(fmt As String, ParamArray args() As Object)
			' The message is formatted here. Literal braces in fmt must be doubled, or
			' String.Format throws.
			MyBase.New(String.Format(fmt, args))
		End Sub
	End Class
End Namespace
