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
        ' The server's task service, which ServiceManager registers for the contract at start.
        ServiceLocator.RegisterService(GetType(ITaskService), GetType(ServiceTask).Assembly.GetType("Sydatra.Server.Services.Tasks.TaskService"))
        Host.User("clerk", "Users")
    End Sub

    <Fact>
    Public Sub AStartedTaskIsPolledUntilItReportsCompletion()
        Dim id = New ExportTask().Start()

        Dim status As String = Nothing
        Assert.True(SpinWait.SpinUntil(Function()
                                           status = Host.Invoke(New TaskController(), "Status", "clerk", New With {id})
                                           Return status.Contains("""Complete"":true")
                                       End Function, 15000))
        Assert.Contains("Exported 3 files.", status)
        Assert.Contains("""PercentComplete"":100", status)
    End Sub

    <Fact>
    Public Sub PollingAnUnknownTaskRaisesTheServicesError()
        Dim ex = Assert.Throws(Of RuleViolation)(Sub() Host.Invoke(New TaskController(), "Status", "clerk", New With {.id = Guid.NewGuid()}))
        Assert.Equal(0, ex.Code)
    End Sub

End Class
