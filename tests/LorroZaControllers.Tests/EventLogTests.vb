Imports System.IO
Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports log4net.Repository.Hierarchy
Imports LorroZa.Web.Manage.Controllers

''' <summary>
''' Checks that the application log download returns a message just written through log4net to a
''' temporary file appender on the root logger.
''' </summary>
Public Class EventLogTests

    <Fact>
    Public Sub AnAdministratorDownloadsTheApplicationLog()
        Host.User("admin", "Users", "Administrators")
        Dim file = Path.Combine(Path.GetTempPath(), "LorroZaControllers.Tests", "Logs", "app.log")
        ' AppendToFile False empties the file on every run. MinimalLock holds the file only while
        ' writing, so the controller can read it.
        Dim appender As New FileAppender With {.Name = "LogFile", .File = file, .AppendToFile = False, .Layout = New PatternLayout("%message%newline"),
                                                .LockingModel = New FileAppender.MinimalLock}
        appender.ActivateOptions()
        Dim root = DirectCast(LogManager.GetRepository(), Hierarchy).Root
        root.AddAppender(appender)
        ' As the application's configuration at start marks it (LogConfigurator.Configure); log4net writes nothing before.
        DirectCast(LogManager.GetRepository(), Hierarchy).Configured = True
        Try
            LogManager.GetLogger("Server").Error("The mail queue stopped.")

            Dim body = Host.Invoke(New EventLogController(), "DownloadApplicationLog", "admin")
            Assert.Contains("The mail queue stopped.", body)
        Finally
            ' The appender is detached from the process-wide root logger and closed, so no later
            ' test keeps writing to this file.
            root.RemoveAppender(appender)
            appender.Close()
        End Try
    End Sub

End Class
