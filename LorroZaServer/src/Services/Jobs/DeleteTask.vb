' Deletes a set of jobs as a background service task. Run copies the request's job IDs into a
' HashSet, which drops duplicates, starts Delete on the task runner and returns the task ID so
' callers can track progress. Delete handles every job inside one session and one transaction.
Imports LorroZa.Services.Jobs
Imports LorroZa.Server.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Rules.Jobs
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Data.Entities
Imports NHibernate.Linq
Imports Sydatra.Data

Namespace Services.Jobs
    Friend NotInheritable Class DeleteTask
        Inherits ServiceTask

        Private ReadOnly JobIDs As HashSet(Of Guid)

        Private Sub New(req As DeleteJobsRequest)
            JobIDs = New HashSet(Of Guid)(req.JobIDs)
        End Sub

        Friend Shared Function Run(req As DeleteJobsRequest) As Guid
            Dim t As New DeleteTask(req)
            t.RunTask(AddressOf t.Delete, Nothing)
            Return t.Id
        End Function

        Private Sub Delete(ByVal state As Object)
            ' One progress step per distinct ID; an ID whose job does not load is skipped and
            ' advances no step.
            AddSteps(JobIDs.Count)

            Using s As New CoreSession()
                Using t As New CoreTransaction()
                    For Each jobID As Guid In JobIDs
                        Dim item As Job = Job.Load(jobID)
                        If item IsNot Nothing Then
                            SetInfo("Deleting '{0}' ...", item.Name)

                            ' The job is taken off the scheduler before its record is deleted.
                            JobManager.UnScheduleJob(item)
                            item.Delete()

                            NextStep(1)
                        End If
                    Next
                End Using
            End Using
        End Sub
    End Class
End Namespace
