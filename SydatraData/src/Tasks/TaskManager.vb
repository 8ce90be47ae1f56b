' Runs delegates on the thread pool, on dedicated threads or on a timer, under the user who was
' current when the delegate was handed in. Each entry point wraps the delegate in a ContextBase
' subclass whose constructor reads CurrentUser.GetName() on the calling thread. Later, on the
' worker thread, RunTask opens a TaskContext with that name, calls InvokeTask and logs any
' exception instead of letting it escape. Timer tasks use a one-shot timer that is re-armed only
' after each run finishes, so runs of one timer never overlap.
Imports System.Threading
Imports Sydatra.Core.Security
Namespace Global.Sydatra.Core.Internals

    Public NotInheritable Class TaskManager

#Region " Private Members "

        Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(TaskManager))
        ''' <summary>
        ''' Shared counter behind the StartTimer overload that takes no due time; each call raises
        ''' it by one before using it.
        ''' </summary>
        Private Shared TimerDelay As Integer = 3

        Private Sub New()
        End Sub

#End Region

#Region " Thread Start "

        Public Shared Sub QueueTask(task As ThreadStart)
            ThreadStartContext.QueueTask(task)
        End Sub

        Public Shared Sub QueueTask(task As WaitCallback, state As Object)
            WaitCallbackContext.QueueTask(task, state)
        End Sub

        ''' <summary>
        ''' When isBackground is False the new thread is a foreground thread, which keeps the
        ''' process alive until the task returns.
        ''' </summary>
        Public Shared Sub StartTask(task As ThreadStart, Optional isBackground As Boolean = False)
            ThreadStartContext.StartTask(task, isBackground)
        End Sub

        Public Shared Sub StartTask(task As WaitCallback, state As Object, Optional isBackground As Boolean = False)
            WaitCallbackContext.StartTask(task, state, isBackground)
        End Sub

        Private NotInheritable Class ThreadStartContext
            Inherits ContextBase

            Private ReadOnly Task As ThreadStart

            Private Sub New(task As ThreadStart)
                MyBase.New(CurrentUser.GetName())
                Me.Task = task
            End Sub

            Protected Overrides Sub InvokeTask()
                Task.Invoke()
            End Sub

            Friend Shared Sub QueueTask(task As ThreadStart)
                Dim context As New ThreadStartContext(task)
                ThreadPool.QueueUserWorkItem(AddressOf context.RunTask, context)
            End Sub

            Friend Shared Sub StartTask(task As ThreadStart, isBackground As Boolean)
                Dim context As New ThreadStartContext(task)
                Dim thread As New Thread(AddressOf context.RunTask) With {.IsBackground = isBackground}
                thread.Start(context)
            End Sub

        End Class

#End Region

#Region " Wait Callback "

        Private NotInheritable Class WaitCallbackContext
            Inherits ContextBase

            Private ReadOnly Task As WaitCallback

            Private ReadOnly State As Object

            Private Sub New(task As WaitCallback, State As Object)
                MyBase.New(CurrentUser.GetName())
                Me.Task = task
                Me.State = State
            End Sub

            Protected Overrides Sub InvokeTask()
                Task.Invoke(State)
            End Sub

            Friend Shared Sub QueueTask(task As WaitCallback, state As Object)
                Dim context As New WaitCallbackContext(task, state)
                ThreadPool.QueueUserWorkItem(AddressOf context.RunTask, context)
            End Sub

            Friend Shared Sub StartTask(task As WaitCallback, state As Object, isBackground As Boolean)
                Dim context As New WaitCallbackContext(task, state)
                Dim thread As New Thread(AddressOf context.RunTask) With {.IsBackground = isBackground}
                thread.Start(context)
            End Sub

        End Class

#End Region

#Region " Timer Callback "

        Public Shared Sub StartTimer(task As TimerCallback, state As Object, period As TimeSpan)
            ' Staggers first runs: since Increment returns the raised value, the first call waits
            ' 4 minutes, the second 5, the third 6, and so on, and concurrent callers never get
            ' the same delay. The returned context is dropped, so the caller gets no handle to
            ' change or dispose this timer.
            Dim delayMinutes = Interlocked.Increment(TimerDelay)
            Dim dueTime = New TimeSpan(0, delayMinutes, 0)
            TimerCallbackContext.StartTimer(task, state, dueTime, period)
        End Sub

        Public Shared Function StartTimer(task As TimerCallback, state As Object, dueTime As TimeSpan, period As TimeSpan) As Sydatra.Core.Tasks.ITimerCallbackContext
            Return TimerCallbackContext.StartTimer(task, state, dueTime, period)
        End Function

        Private NotInheritable Class TimerCallbackContext
            Inherits ContextBase
            Implements IDisposable, Sydatra.Core.Tasks.ITimerCallbackContext

            Private ReadOnly Task As TimerCallback

            Private ReadOnly State As Object

            Private Timer As Timer

            Private Period As TimeSpan

            Private ReadOnly Lock As New Object

            Private Sub New(task As TimerCallback, state As Object, period As TimeSpan)
                MyBase.New(CurrentUser.GetName())
                Me.Task = task
                Me.State = state
                Me.Period = period
            End Sub

            ''' <summary>
            ''' After each run, whether it returned or threw, the timer is disposed when Period is
            ''' infinite and is otherwise re-armed one Period from now. The lock keeps this from
            ''' racing with Change or Dispose. For example, with a 10-minute Period and a 2-minute
            ''' run, the next run starts 12 minutes after the previous one began.
            ''' </summary>
            Protected Overrides Sub InvokeTask()
                Try
                    Task.Invoke(State)
                Finally
                    SyncLock Lock
                        If Me.Timer IsNot Nothing Then
                            If Me.Period = Timeout.InfiniteTimeSpan Then
                                ' Dispose takes the same lock again, which SyncLock allows on the
                                ' thread that already holds it.
                                Dispose()
                                Me.Timer = Nothing
                            Else
                                Me.Timer.Change(Me.Period, Timeout.InfiniteTimeSpan)
                            End If
                        End If
                    End SyncLock
                End Try
            End Sub

            ''' <summary>
            ''' Unhooks the DomainUnload handler so the domain no longer references this context,
            ''' then disposes the timer. Because Timer is set to Nothing, repeated calls do nothing.
            ''' </summary>
            Private Sub Dispose() Implements IDisposable.Dispose
                SyncLock Lock
                    If Me.Timer IsNot Nothing Then
                        RemoveHandler AppDomain.CurrentDomain.DomainUnload, AddressOf DisposeHandler
                        Me.Timer.Dispose()
                        Me.Timer = Nothing
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' Sets the period that the timer is re-armed with after each run, and the next run one
            ''' period from now.
            ''' </summary>
            Private Sub Change(period As TimeSpan) Implements Sydatra.Core.Tasks.ITimerCallbackContext.Change
                SyncLock Lock
                    Me.Period = period
                    ' If the timer is already gone, only the stored period changes and nothing is
                    ' scheduled.
                    Me.Timer?.Change(period, Timeout.InfiniteTimeSpan)
                End SyncLock
            End Sub

            Private Sub DisposeHandler(sender As Object, args As EventArgs)
                Dispose()
            End Sub

            Friend Shared Function StartTimer(task As TimerCallback, state As Object, dueTime As TimeSpan, period As TimeSpan) As TimerCallbackContext
                Dim context As New TimerCallbackContext(task, state, period)
                ' Created with an infinite period so it fires once; InvokeTask does all later
                ' scheduling, and the DomainUnload handler disposes it if the domain goes away
                ' first.
                context.Timer = New Timer(AddressOf context.RunTask, context, dueTime, Timeout.InfiniteTimeSpan)
                AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf context.DisposeHandler
                Return context
            End Function

        End Class

#End Region

        Private MustInherit Class ContextBase

            Private ReadOnly UserName As String

            Protected Sub New(userName As String)
                Me.UserName = userName
            End Sub

            ''' <summary>
            ''' The state argument is the context itself and is passed only to fit the ThreadPool,
            ''' Thread and Timer delegate shapes; the instance fields are used instead. The catch
            ''' keeps a failing task, or a failure while opening or closing the TaskContext, from
            ''' becoming an unhandled exception on the worker thread.
            ''' </summary>
            Protected Sub RunTask(state As Object)
                Try
                    Using CTX As New TaskContext(UserName)
                        InvokeTask()
                    End Using
                Catch e As Exception
                    Log.Error("Task failed!", e)
                End Try
            End Sub

            Protected MustOverride Sub InvokeTask()

        End Class

    End Class

End Namespace
