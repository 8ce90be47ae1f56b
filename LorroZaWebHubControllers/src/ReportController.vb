Imports System.IO
Imports System.Web.Mvc
Imports LorroZa.Services.Reports
Imports System.Text
Imports AutoMapper
Imports LorroZa.Web.Hub.Modules.Reports
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports LorroZa.Services.Rules
Imports LorroZa.Web.Hub.Modules

Public Class ReportController
    Inherits HubAreaController

    <HttpGet>
    Function GetReports(entityId As Integer) As ActionResult
        Dim client As New ReportServiceClient
        Dim serviceResponse As ServiceResponse(Of ReportCollection)

        serviceResponse = client.ListReports(entityId)

        If serviceResponse.HasError Then
            RuleViolationManager.Throw(serviceResponse.Error)
        End If

        Dim modelData = Mapper.Map(Of List(Of ReportUIO))(serviceResponse.Data)

        Return JsonNet(modelData)
    End Function

    <HttpGet>
    Function Export(id As Integer, Optional ByVal entityId? As Integer = Nothing) As ActionResult
        Dim client As New ReportServiceClient
        Dim request As New ExportReportRequest() With {.ReportID = id, .EntityID = entityId}
        Dim serviceReponse = client.ExportReport(request)

        If serviceReponse.HasError Then
            ThrowReportError(serviceReponse.Error.Message)
        End If

        Return GetExportActionResult(serviceReponse.Data)
    End Function
    <HttpGet>
    Function Render(reportId As Integer, Optional entityId As Integer = 0, Optional context As Dictionary(Of String, Object) = Nothing) As ActionResult
        Dim client As New ReportServiceClient
        Dim request As New ExportReportRequest() With {.ReportID = reportId, .EntityID = entityId, .OnlyHTML = True, .Values = New ContextValueCollection(context)}
        Dim response = client.ExportReport(request)

        If response.HasError Then
            ThrowReportError(response.Error.Message)
        End If

        ' The HTML is read from the file path the service returns, and the values the service
        ' sends back are mapped so the view gets the context the report was rendered with.
        Dim uio As New RenderedReportUIO With {.Content = IO.File.ReadAllText(response.Data.FilePath),
                                               .Context = Mapper.Map(Of ReportValueCollectionUIO)(response.Data.Values),
                                               .EntityId = entityId,
                                               .ReportId = reportId,
                                               .ReportName = response.Data.Name,
                                               .Themed = response.Data.IsThemed}
        Return View("~/Areas/Hub/Views/Report/render.vbhtml", uio)
    End Function
    ''' <summary>
    ''' Any MIME type containing "html", such as "text/html", returns the file's text inline as a
    ''' ContentResult; every other type is sent as a file using the service's MIME type and file
    ''' name.
    ''' </summary>
    Private Function GetExportActionResult(export As ExportResponse) As ActionResult
        Dim actionResult As ActionResult

        If export.MimeType.Contains("html") Then
            actionResult = New ContentResult() With {.Content = IO.File.ReadAllText(export.FilePath)}
        Else
            actionResult = File(export.FilePath, export.MimeType, export.FileName)
        End If

        Return actionResult
    End Function
    ''' <summary>
    ''' The service message is wrapped in HTML with &lt;br/&gt; breaks and a contact line. The text
    ''' is passed as the argument to a "{0}" format, not as the format itself, which keeps any
    ''' braces in the message out of the format string.
    ''' </summary>
    Private Sub ThrowReportError(errorMessage As String)
        Dim mbError As New StringBuilder

        mbError.Append("The report could not be generated.<br/><br/>")
        mbError.Append($"{errorMessage}<br/><br/>")
        mbError.Append("Contact your system administrator for assistance.")
        RuleViolationManager.Throw("{0}", mbError)
    End Sub

End Class
