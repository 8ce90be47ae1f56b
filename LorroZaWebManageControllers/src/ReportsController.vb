Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Client
Imports LorroZa.Models
Imports LorroZa.Services.Reports
Imports LorroZa.Web.Resources
Imports Sydatra.Client.Tasks
Imports LorroZa.Client.Shared

Public Class ReportsController
    Inherits ManageAreaController

    Private ReadOnly _reportService As IReportService = New ReportServiceClient()

    <HttpGet()> _
    Function Index() As ActionResult
        ' Only the "Reports" view-state identifier is returned; the report list is fetched by
        ' other calls.
        Return JsonNetResult.GetResult(New With {
            .viewStateId = "Reports".GetViewStateId
        })
    End Function

    <HttpDelete()> _
    Function Delete(ids As List(Of Integer)) As ActionResult
        ' All the given report ids go in one delete request, which runs as a task, and the client
        ' receives the task id.
        Dim request As New DeleteRequest(ids)
        Dim response = _reportService.DeleteReports(request)
        If response.HasError Then RuleViolationManager.Throw(response.Error)
        Return JsonNet(New TaskStart(response.Data.TaskID))
    End Function

End Class

''' <summary>
''' TaskStart variant that maps alert codes 1 and 2 to the conflict dialog resource, so the client
''' opens that dialog when the task raises either code.
''' </summary>
Public Class UnpackTaskStart
    Inherits TaskStart
    'Define specific alerts

    Public Sub New(taskId As Guid)
        MyBase.New(taskId)
    End Sub

    Protected Overrides Sub RegisterAlerts()
        Alerts().Add(1, "PDJS.Manage.Resources.ConflictDialog")
        Alerts().Add(2, "PDJS.Manage.Resources.ConflictDialog")
    End Sub

End Class

''' <summary>
''' Registers the same alerts as UnpackTaskStart, for move tasks: codes 1 and 2 both map to the
''' conflict dialog.
''' </summary>
Public Class MoveTaskStart
    Inherits TaskStart
    'Define specific alerts

    Public Sub New(taskId As Guid)
        MyBase.New(taskId)
    End Sub

    Protected Overrides Sub RegisterAlerts()
        Alerts().Add(1, "PDJS.Manage.Resources.ConflictDialog")
        Alerts().Add(2, "PDJS.Manage.Resources.ConflictDialog")
    End Sub

End Class
