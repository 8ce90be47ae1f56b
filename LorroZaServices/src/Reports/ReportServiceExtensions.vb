Imports System.IO
Imports System.Runtime.CompilerServices
Imports Sydatra.Services

Namespace Reports

    ''' <summary>
    ''' The export form that the Shared area's ReportController calls: an ExportRequest in, the exported
    ''' file's content out, through the service's ExportReport operation.
    ''' </summary>
    Public Module ReportServiceExtensions

        <Extension()>
        Public Function ExportReport(service As IReportService, req As ExportRequest) As ServiceResponse(Of ExportDTO)
            Dim response = service.ExportReport(New ExportReportRequest With {.ReportID = req.ReportId, .EntityID = req.EntityId})
            If response.HasError Then Return New ServiceResponse(Of ExportDTO) With {.Error = response.Error}

            Return New ServiceResponse(Of ExportDTO)(New ExportDTO With {
                .FileName = response.Data.FileName,
                .MimeType = response.Data.MimeType,
                .Content = File.ReadAllBytes(response.Data.FilePath)
            })
        End Function

    End Module

End Namespace
