Imports System.Threading
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks

Public Class ServiceTaskTests

    ''' <summary>
    ''' Makes ServiceTask's Id, RunTask and RaiseAlert reachable from the tests.
    ''' </summary>
    Private NotInheritable Class ImportTask
        Inherits ServiceTask

        Public ReadOnly Property TaskID As Guid
            Get
                Return Id
            End Get
        End Property

        Public Property Reply As TaskReplyDTO

        Public Function Start(work As Action(Of ImportTask)) As ImportTask
            ' The work ignores the state argument and receives this task instead. Start returns Me
            ' so a test can build and start a task in one expression.
            RunTask(Sub(state) work(Me), Nothing)
            Return Me
        End Function

        Public Function Ask() As TaskReplyDTO
            ' Raises an alert with a wait of 10000. As the alert test checks, the result is the
            ' very reply object passed to NotifyTask.
            Return RaiseAlert(New TaskAlertDTO(1), 10000)
        End Function

        Public Function WaitUntilDone() As TaskStatusDTO
            ' Polls for up to 15 seconds until the task is no longer active, failing the test if
            ' it still is, and then reads its status.
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(TaskID), 15000))
            Return GetTaskStatus()
        End Function

    End Class

    Public Sub New()
        ' xUnit builds a new instance for each test, but Factory.Init builds the factory only when
        ' none exists.
        Factory.Init()
    End Sub

    Private Shared Function Texts(status As TaskStatusDTO) As String()
        Return status.Messages.Select(Function(m) m.Message).ToArray()
    End Function

    <Fact>
    Public Sub ACompletedTaskReportsAllItsStepsAndEachMessageOnce()
        Dim task = New ImportTask().Start(Sub(t)
                                              ' Three steps are added and only one is marked done,
                                              ' yet a completed task still reports 100 percent.
                                              t.AddSteps(3)
                                              t.NextStep()
                                              t.AddInfo("Imported {0} rows.", 12)
                                          End Sub)

        Dim status = task.WaitUntilDone()

        Assert.True(status.Complete)
        Assert.False(status.Failed)
        Assert.Equal(100, status.PercentComplete)
        Assert.Contains("Imported 12 rows.", Texts(status))
        Assert.Equal("Task complete.", status.LastAction)
        ' A second status read has no messages, because the messages were handed out by the first
        ' read.
        Assert.Empty(task.GetTaskStatus().Messages)
    End Sub

    <Fact>
    Public Sub AFailedTaskKeepsItsProgressAndReportsWhy()
        Dim task = New ImportTask().Start(Sub(t)
                                              t.AddSteps(4)
                                              t.NextStep()
                                              ' Four steps with one done gives 25 percent, which
                                              ' the failed status keeps. The formatted failure
                                              ' text comes just before "Task failed." at the end
                                              ' of the messages.
                                              t.FailTask("Bad row {0}.", 3)
                                          End Sub)

        Dim status = task.WaitUntilDone()

        Assert.True(status.Failed)
        Assert.Equal(25, status.PercentComplete)
        Assert.Equal({"Bad row 3.", "Task failed."}, Texts(status).Skip(Texts(status).Length - 2))
    End Sub

    <Fact>
    Public Sub AnAlertWaitsForTheReplyThatNotifyTaskSends()
        ' The task body blocks in Ask until the reply sent below arrives.
        Dim task = New ImportTask().Start(Sub(t) t.Reply = t.Ask())

        ' Waits until the task's alert is visible in its status before replying.
        Assert.True(SpinWait.SpinUntil(Function() task.GetTaskStatus().Alert IsNot Nothing, 10000))
        Dim reply As New TaskReplyDTO With {.TaskID = task.TaskID}
        ' The reply names its task by TaskID, and NotifyTask returns True when the reply is
        ' delivered.
        Assert.True(ServiceTask.GetTask(task.TaskID).NotifyTask(reply))

        task.WaitUntilDone()
        Assert.Same(reply, task.Reply)
    End Sub

    <Fact>
    Public Sub TasksOfOneKindRunOneAfterAnother()
        ' release keeps the first task running until the test sets it, and firstRuns shows that
        ' the first task has started.
        Dim release As New ManualResetEventSlim()
        Dim firstRuns As New ManualResetEventSlim()
        Dim first = New ImportTask().Start(Sub(t)
                                               firstRuns.Set()
                                               release.Wait(15000)
                                           End Sub)
        Assert.True(firstRuns.Wait(10000))
        Dim secondRan As New ManualResetEventSlim()
        Dim second = New ImportTask().Start(Sub(t) secondRan.Set())

        ' Both tasks are ImportTask, so the second must not start while the first still holds. A
        ' wait of 1.5 seconds without its signal supports that.
        Assert.False(secondRan.Wait(1500))
        release.Set()
        ' Once the first task is released, the second is expected to run.
        Assert.True(secondRan.Wait(10000))
        first.WaitUntilDone()
        second.WaitUntilDone()
    End Sub

End Class
