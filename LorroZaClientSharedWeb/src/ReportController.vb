' Exports a report over HTTP GET: Export passes the report id and optional entity id to the report
' service, and GetExportActionResult turns the returned export into a response. On a service
' error, RuleViolationManager gets a fixed message rather than the service's own error.
Imports System.Web.Mvc
Imports LorroZa.Services.Reports
Imports LorroZa.Web
Imports System.Text

Public Class ReportController
    Inherits SharedAreaController

    Private _reportService As IReportService

    Public Sub New()
        _reportService = New ReportServiceClient()
    End Sub

    <HttpGet>
    Public Function Export(id As Integer, Optional entityId As Integer? = Nothing) As ActionResult
        Dim result As ActionResult = Nothing
        Dim response = _reportService.ExportReport(New ExportRequest With {
                                                    .ReportId = id,
                                                    .EntityId = entityId
                                                   })
        If Not response.HasError Then
            result = GetExportActionResult(response.Data)

        Else
            RuleViolationManager.Throw("The report could not be generated. Contact your system administrator for assistance.")
        End If

        Return result
    End Function

    Private Function GetExportActionResult(export As ExportDTO) As ActionResult
        Dim result As ActionResult = Nothing

        ' Any MIME type containing "html", such as text/html, is returned as inline text decoded
        ' as UTF-8, while every other type is sent as a file named by FileName.
        If export.MimeType.Contains("html") Then
            result = New ContentResult With {
                                   .Content = Encoding.UTF8.GetString(export.Content)
                               }
        Else
            result = File(export.Content, export.MimeType, export.FileName)
        End If

        Return result
    End Function

End Class
