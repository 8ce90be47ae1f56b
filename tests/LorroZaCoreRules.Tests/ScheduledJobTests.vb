Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Quartz
Imports Quartz.Impl
Imports Quartz.Spi
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Rules.Jobs
Imports LorroZa.Services.Jobs

''' <summary>
''' A stored job and its rule script run by the scheduler's job (ScheduledJob) as Quartz fires it. The jobs module
''' needs a licence that can't be had here: its check stays in force, and the run begins behind it, with the steps
''' that ScheduledJob takes once the check has passed.
''' </summary>
Public Class ScheduledJobTests

    Public Sub New()
        Installed.Init()
    End Sub

    ''' <summary>The context that Quartz hands the job when the trigger that JobManager makes for it fires.</summary>
    Private Shared Function Fire(job As Job, run As IJob) As IJobExecutionContext
        Dim make = Function(name As String) GetType(JobManager).GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic, Nothing, {GetType(Job)}, Nothing).Invoke(Nothing, {job})
        Dim detail = DirectCast(make("CreateJob"), IJobDetail)
        Dim trigger = DirectCast(make("CreateTrigger"), IOperableTrigger)
        Return New JobExecutionContextImpl(Nothing, New TriggerFiredBundle(detail, trigger, Nothing, False, DateTimeOffset.UtcNow, DateTimeOffset.UtcNow, Nothing,
                                                                           trigger.GetFireTimeAfter(DateTimeOffset.UtcNow)), run)
    End Function

    ''' <summary>ScheduledJob.ExecuteJob's steps after its licence check, in its order, on a run that succeeds.</summary>
    Private Shared Sub RunBehindTheLicenceCheck(run As ScheduledJob, context As IJobExecutionContext)
        Dim [step] = Sub(name As String, args As Object()) GetType(ScheduledJob).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(run, args)
        [step]("InitJobID", {context})
        [step]("InitJob", Nothing)
        Dim jobEvent = DirectCast(GetType(ScheduledJob).GetField("JobEvent", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(run), JobEvent)
        Using New TaskContext(jobEvent.RunAs)
            [step]("StartJob", {context})
            [step]("ExecuteRules", Nothing)
        End Using
        jobEvent.DateCompleted = Date.Now
        Using New TaskContext(jobEvent.RunAs)
            Using New DataSession()
                [step]("SendNotifications", Nothing)
            End Using
        End Using
        Using New TaskContext(jobEvent.RunAs)
            [step]("UpdateJob", {context})
        End Using
    End Sub

    <Fact>
    Public Sub AStoredJobRunsItsScriptAsItsUserRecordsTheRunAndQueuesItsSuccessMail()
        Dim name = "Nightly " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim job As Job
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                ' The success mail goes to the administrator, through a mail server that takes nothing.
                CurrentSession.CreateSQLQuery("UPDATE [dbo].[Identity] SET [Email] = :email WHERE [Name] = 'admin'").SetString("email", "admin@example.com").ExecuteUpdate()
                Dim closed As New TcpListener(IPAddress.Loopback, 0)
                closed.Start()
                Dim settings = MailServerSettings.Load()
                settings.Port = CType(closed.LocalEndpoint, IPEndPoint).Port
                closed.Stop()
                settings.Save()

                Dim script As New LorroZa.Core.Rules.RuleScript(name)
                script.Persist()
                script.SetStringContent("<rules><alert text=""Checked the ledgers.""/></rules>")
                job = New Job(name, Nothing) With {.RunAs = "admin", .NotifyOnSuccess = "admin", .Script = script}
                job.Schedule.Recurrence = Recurrence.Daily
                job.Schedule.Hour = 2
                job.Persist()
            End Using
        End Using

        ' Unlicensed, the scheduler's job runs nothing.
        Dim run As New ScheduledJob()
        run.Execute(Fire(job, run)).Wait()
        Using New DataSession
            Assert.Null(Job.Load(job.Id).LastRunAt)
        End Using

        run = New ScheduledJob()
        RunBehindTheLicenceCheck(run, Fire(job, run))

        Using New DataSession
            Dim stored = Job.Load(job.Id)
            Assert.Equal(LorroZa.Services.Jobs.JobStatus.Ready, stored.Status)
            Assert.NotNull(stored.LastRunAt)
            Assert.True(stored.NextRunAt.Value.Hour = 2)
            Dim ran = CurrentSession.CreateQuery("from JobEvent e where e.Job.Id = :id").SetGuid("id", job.Id).List(Of JobEvent)().Single()
            Assert.Equal(("admin", JobEventStatus.Warning, "Checked the ledgers."), (ran.RunAs, ran.Status, ran.Alerts))
            Assert.Contains(MailRequest.List(), Function(m) m.SendTo = "admin@example.com" AndAlso m.Subject = "Job Successful: " & name)
        End Using
    End Sub

End Class
