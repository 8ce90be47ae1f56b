Imports System.IO
Imports LorroZa.Services.Reports
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

''' <summary>
''' The Shared area's report export: an ExportRequest through ReportServiceClient to the IReportService
''' registered in process, as the web application calls it.
''' </summary>
Public Class ReportExportTests

    ''' <summary>Exports a CSV file naming the entity; report 0 does not exist.</summary>
    Public Class FakeReportService
        Implements IReportService

        ''' <summary>
        ''' A null ReportID becomes 0 through GetValueOrDefault, so a missing or zero ID throws.
        ''' Otherwise the fake writes a CSV file at a fixed temporary path, replacing any earlier
        ''' one, and returns only its path, name and MIME type.
        ''' </summary>
        Public Function ExportReport(req As ExportReportRequest) As ServiceResponse(Of ExportReportResponse) Implements IReportService.ExportReport
            If req.ReportID.GetValueOrDefault() = 0 Then Throw New InvalidOperationException("Report not found.")
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "LorroZaServices.Tests.csv")
            ' For EntityID 42 the file holds "entity;42", and ReportID 7 gives the file name
            ' "Report7.csv"; the test checks both.
            File.WriteAllText(path, $"entity;{req.EntityID}")
            Return New ServiceResponse(Of ExportReportResponse)(New ExportReportResponse With {
                .FilePath = path, .FileName = $"Report{req.ReportID}.csv", .MimeType = "text/csv"})
        End Function

        ''' <summary>
        ''' The test calls only ExportReport, so the remaining interface members just throw
        ''' NotSupportedException.
        ''' </summary>
        Public Function AddReport(report As ReportDTO) As ServiceResponse(Of Integer?) Implements IReportService.AddReport
            Throw New NotSupportedException()
        End Function

        Public Function DeleteReports(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements IReportService.DeleteReports
            Throw New NotSupportedException()
        End Function

        Public Function LoadReport(reportID As Integer, content As Boolean) As ServiceResponse(Of ReportDTO) Implements IReportService.LoadReport
            Throw New NotSupportedException()
        End Function

        Public Function SaveReport(report As ReportDTO) As ServiceResponse Implements IReportService.SaveReport
            Throw New NotSupportedException()
        End Function

        Public Function GetReferences(reportID As Integer) As ServiceResponse(Of ReportReferencesDTO) Implements IReportService.GetReferences
            Throw New NotSupportedException()
        End Function

        Public Function ListHtmlReports() As ServiceResponse(Of ReportCollection) Implements IReportService.ListHtmlReports
            Throw New NotSupportedException()
        End Function

        Public Function ListReports(entID As Integer) As ServiceResponse(Of ReportCollection) Implements IReportService.ListReports
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' The shared constructor runs once, before the first test instance, and registers the fake's
    ''' type rather than an instance against IReportService.
    ''' </summary>
    Shared Sub New()
        ServiceLocator.RegisterService(GetType(IReportService), GetType(FakeReportService))
    End Sub

    <Fact>
    Public Sub ExportRequestReturnsTheExportedFile()
        ' The client is used through the service interface, as the web application calls it.
        Dim service As IReportService = New ReportServiceClient()

        ' ExportRequest is not the service's ExportReportRequest. The name "Report7.csv" and the
        ' content "entity;42" show that ReportId 7 and EntityId 42 reached the fake. The Content
        ' bytes show the client returns the file's contents, while the fake returned only its
        ' path.
        Dim resp = service.ExportReport(New ExportRequest With {.ReportId = 7, .EntityId = 42})

        Assert.False(resp.HasError)
        Assert.Equal("Report7.csv", resp.Data.FileName)
        Assert.Equal("text/csv", resp.Data.MimeType)
        Assert.Equal("entity;42", Text.Encoding.UTF8.GetString(resp.Data.Content))
    End Sub

End Class
