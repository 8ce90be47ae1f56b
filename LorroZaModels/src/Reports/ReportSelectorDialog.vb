' Builds the start-up data for a client dialog that picks a report for one entity.
' GetClientInitData pairs the entity id with the reports the report service lists for that entity.
' Each report becomes an anonymous object with id, icon, name, description and HTML flag, and the
' icon is chosen from the template's file extension.
Imports System.Web.Mvc
Imports LorroZa.Services.Reports
Imports LorroZa.Services
Imports LorroZa.Core
Imports Sydatra.Services

Namespace Reports
    Public Class ReportSelectorDialog

        Sub New(ByVal entityId As Integer)
            TargetEntityId = entityId
        End Sub

        Private Property TargetEntityId As Integer

        Public Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"entityId", TargetEntityId},
                                                           {"reportTypes", GetReportTypesList()}}
        End Function

        Private Function GetReportTypesList() As List(Of Object)
            Dim rtnList As New List(Of Object)
            Dim reportsService As IReportService = New ReportServiceClient
            Dim response As ServiceResponse(Of ReportCollection) = reportsService.ListReports(TargetEntityId)
            For Each report As ReportDTO In response.Data
                rtnList.Add(New With {.value = report.Id,
                                      .icon = GetReportIcon(report),
                                      .text = report.Name,
                                      .description = report.Description,
                                      .isHtml = report.IsHTML})
            Next
            Return rtnList
        End Function

        ''' <summary>
        ''' gets a icon for the passed in report based on file type icon
        ''' </summary>
        ''' <param name="report"></param>
        Private Function GetReportIcon(ByVal report As ReportDTO) As String
            ' Select Case True takes the first case whose test holds, matching extensions without
            ' regard to case: "Summary.XLSX" gets the Excel icon, and a template ending in
            ' anything other than .xlsx or .docx gets the generic document icon.
            Select Case True
                Case report.TemplateName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)
                    Return "MSOFFICE_EXCEL.PNG"
                Case report.TemplateName.EndsWith(".docx", StringComparison.OrdinalIgnoreCase)
                    Return "MSOFFICE_WORD.PNG"
                Case Else
                    Return "DOCUMENT.PNG"
            End Select
        End Function


    End Class
End Namespace
