Imports System.Threading
Imports NHibernate
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Data

Public Class SessionTests

    Public Sub New()
        Factory.Init()
    End Sub

    <Fact>
    Public Sub OnlyTheOutermostCoreSessionUnbindsAndItHandsTheOpenSessionToUnBind()
        Dim unbound As ISession = Nothing
        Dim wasOpen As Boolean
        ' Records the session handed to UnBind and whether it was still open at that moment.
        Dim handler As SessionManager.UnBindEventHandler = Sub(s)
                                                               unbound = s
                                                               wasOpen = s.IsOpen
                                                           End Sub
        ' UnBind is reached through the type itself, so the handler is removed in Finally to keep
        ' it from running in other tests.
        AddHandler SessionManager.UnBind, handler
        Try
            Dim outer As ISession
            Using New CoreSession()
                outer = SessionManager.GetCurrentSession()
                Using New CoreSession()
                    ' The nested CoreSession reuses the outer session instead of binding a new
                    ' one.
                    Assert.Same(outer, SessionManager.GetCurrentSession())
                End Using
                ' Disposing the inner CoreSession left the session bound.
                Assert.True(SessionManager.HasCurrentSession())
            End Using

            Assert.False(SessionManager.HasCurrentSession())
            Assert.Same(outer, unbound)
            Assert.True(wasOpen)
            ' UnBind saw the session open, and it was closed only afterwards.
            Assert.False(outer.IsOpen)
        Finally
            RemoveHandler SessionManager.UnBind, handler
        End Try
    End Sub

    <Fact>
    Public Sub QueuedWorkRunsAsTheCallersUserAndItsSessionIsClosedAfterwards()
        ' The ThreadLocal holds "alice" only on the test thread. The queued work runs on another
        ' thread, where it would read Nothing, so getting "alice" there shows the caller's name
        ' was carried with the work.
        Dim requestUser As New ThreadLocal(Of String)()
        requestUser.Value = "alice"
        CurrentUser.SetNameFunc(Function() requestUser.Value)
        Try
            Dim done As New ManualResetEventSlim()
            Dim userInTask As String = Nothing
            Dim session As ISession = Nothing
            TaskManager.QueueTask(Sub()
                                      userInTask = CurrentUser.GetName()
                                      ' The work binds a session and never closes it, so closing
                                      ' it is left to the task manager after the work ends.
                                      SessionManager.BindSession()
                                      session = SessionManager.GetCurrentSession()
                                      done.Set()
                                  End Sub)

            Assert.True(done.Wait(10000))
            Assert.Equal("alice", userInTask)
            ' The session is closed only after done is set, so the test polls until it is.
            Assert.True(SpinWait.SpinUntil(Function() Not session.IsOpen, 10000))
        Finally
            ' Puts back the name function so that later tests do not see "alice".
            CurrentUser.SetNameFunc(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ATaskContextNestedInAnActiveOneLeavesTheOuterUserAndSessionInPlace()
        ' The outer context makes "nightly" the current user, and a session is bound inside it.
        Using New Sydatra.Core.TaskContext("nightly")
            SessionManager.BindSession()
            ' A nested context that is disposed at once must not undo the outer user or session.
            Using New Sydatra.Core.TaskContext("other")
            End Using

            Assert.True(SessionManager.HasCurrentSession())
            Assert.Equal("nightly", CurrentUser.GetName())
        End Using
        ' Disposing the outer context unbinds the session bound inside it.
        Assert.False(SessionManager.HasCurrentSession())
    End Sub

End Class
