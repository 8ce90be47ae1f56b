' Deletes report templates as a background task. All reports share one session and one transaction
' opened in DoWork. No exceptions are caught here, so an exception from any report leaves the
' loop. Referenced reports are skipped with a warning, and ids that load as Nothing are ignored.
Imports Sydatra.Data
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Reports
Imports Svc = LorroZa.Services.Reports


Namespace Services.Reports


    Friend NotInheritable Class DeleteTask
        Inherits ServiceTask

        Private ReadOnly Request As Svc.DeleteRequest

        Private Sub New(req As Svc.DeleteRequest)
            Request = req
        End Sub

        Friend Shared Function Run(req As Svc.DeleteRequest) As TaskDTO
            Dim task = New DeleteTask(req)
            task.RunTask(AddressOf task.DoWork, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub DoWork(state As Object)
            Using New CoreSession()
                Using New CoreTransaction()
                    DeleteReports()
                End Using
            End Using
        End Sub

        Private Sub DeleteReports()
            ' Adds one progress step per id, advanced after each report whether it was deleted or
            ' skipped.
            AddSteps(Request.ReportIDs.Count)
            For Each reportID As Integer In Request.ReportIDs
                DeleteReport(reportID)
                NextStep(1)
            Next
        End Sub

        Private Sub DeleteReport(reportID As Integer)
            Dim rpt As ReportTemplate = ReportTemplate.Load(reportID)
            If rpt IsNot Nothing Then
                ' A report still referenced by a canvas is kept, and the run continues with the
                ' next id.
                If rpt.IsReferenced() Then
                    AddWarn("Skipping '{0}' because it is referenced by a canvas.", rpt.Name)
                Else
                    SetInfo("Deleting '{0}' ...", rpt.Name)
                    rpt.Delete()
                End If
            End If
        End Sub

    End Class

End Namespace
