Imports System.Net
Imports System.Web.Mvc
Imports LorroZa.Client
Imports LorroZa.Services.Reports
Imports LorroZa.Web.Resources

Public Class ReportController
    Inherits ManageAreaController

    Private ReadOnly _reportService As IReportService = New ReportServiceClient()

    ''' <summary>
    ''' Sends a report's template as a downloadable file.
    ''' </summary>
    <HttpGet()>
    Function Download(id As Integer) As ActionResult

        Dim result As ActionResult = Nothing

        Dim response = _reportService.LoadReport(id, True)
        ' A service error becomes a 400 response here instead of going through
        ' RuleViolationManager as the other controllers do.
        If Not response.HasError Then
            result = GetDownloadActionResult(response.Data)
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        Return result

    End Function

    Private Function GetDownloadActionResult(report As ReportDTO) As ActionResult
        ' The template bytes are sent as application/octet-stream under the stored template name,
        ' so the browser saves them rather than displaying them.
        Return File(report.TemplateContent, "application/octet-stream", report.TemplateName)
    End Function

End Class
