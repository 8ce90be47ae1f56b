Imports System.Threading
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Client.Shared.Web
Imports LorroZa.Web

Public Class TaskTests

    Private NotInheritable Class ExportTask
        Inherits ServiceTask

        Public Function Start() As Guid
            RunTask(Sub(state)
                        AddSteps(2)
                        NextStep()
                        AddInfo("Exported {0} files.", 3)
                    End Sub, Nothing)
            Return Id
        End Function

    End Class

    Shared Sub New()
        Host.User("clerk", "Users")
    End Sub

    <Fact>
    Public Sub AStartedTaskIsPolledUntilItReportsCompletion()
        Dim id = New ExportTask().Start()

        ' Each message of the task reaches one poll only: keep what every poll answered.
        Dim status As String = Nothing
        Dim polled As New Text.StringBuilder
        Assert.True(SpinWait.SpinUntil(Function()
                                           status = Host.Invoke(New TaskController(), "Status", "clerk", New With {id})
                                           polled.Append(status)
                                           Return status.Contains("""Complete"":true")
                                       End Function, 15000))
        Assert.Contains("Exported 3 files.", polled.ToString())
        Assert.Contains("""PercentComplete"":100", status)
    End Sub

    <Fact>
    Public Sub PollingAnUnknownTaskRaisesTheServicesError()
        Dim ex = Assert.Throws(Of RuleViolation)(Sub() Host.Invoke(New TaskController(), "Status", "clerk", New With {.id = Guid.NewGuid()}))
        Assert.Equal(0, ex.Code)
    End Sub

End Class
