Imports Sydatra.Data
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Core.Jobs
Imports LorroZa.Services.Jobs

Namespace Services.Jobs

    '----------------------------------------------------------------------------------------------------
    ' task
    '----------------------------------------------------------------------------------------------------

    Friend NotInheritable Class DeleteJobsTask
        Inherits ServiceTask

        ''' <summary>
        ''' A set, so duplicate IDs in the request are deleted once and counted once. For example, a
        ''' request with IDs A, A, B gives two steps and two deletions.
        ''' </summary>
        Private ReadOnly JobIDs As HashSet(Of Guid)

        '----------------------------------------------------------------------------------------------------
        ' start
        '----------------------------------------------------------------------------------------------------

        Private Sub New(req As DeleteJobsRequest)
            ' Copies the request's IDs at construction, so later changes to the request do not
            ' affect the task. A null ID list would make the HashSet constructor throw.
            JobIDs = New HashSet(Of Guid)(req.JobIDs)
        End Sub

        ''' <summary>
        ''' Creates the task, hands RunDeleteTask to RunTask, and returns only the task ID so the
        ''' caller can track progress by it.
        ''' </summary>
        Friend Shared Function Run(req As DeleteJobsRequest) As TaskDTO
            Dim task = New DeleteJobsTask(req)
            task.RunTask(AddressOf task.RunDeleteTask, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        '----------------------------------------------------------------------------------------------------
        ' tasks
        '----------------------------------------------------------------------------------------------------

        Private Sub RunDeleteTask(state As Object)
            ' One step per distinct job ID. This matches the single NextStep call made per loop
            ' iteration in DeleteJobs.
            AddSteps(JobIDs.Count)
            ' One data session spans all deletions, and Job.Load, UnScheduleJob and Delete all run
            ' inside it.
            Using session = New DataSession()
                DeleteJobs()
            End Using
        End Sub

        '----------------------------------------------------------------------------------------------------
        ' methods
        '----------------------------------------------------------------------------------------------------

        Private Sub DeleteJobs()
            For Each jobID In JobIDs

                ' load

                Dim loadedJob As Job = Job.Load(jobID)

                ' An ID with no matching job is skipped without a message, but it still consumes
                ' its step.
                If loadedJob IsNot Nothing Then
                    SetInfo("Deleting '{0}' ...", loadedJob.Name)
                    ' The job is unscheduled before it is deleted, so the scheduler is cleared of
                    ' it before the record goes.
                    LorroZa.Core.Rules.Jobs.JobManager.UnScheduleJob(loadedJob)
                    loadedJob.Delete()
                End If

                ' Sits outside the If, so progress reaches the step total even when some IDs were
                ' not found.
                NextStep()

            Next jobID
        End Sub

    End Class

End Namespace
