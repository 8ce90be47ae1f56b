Imports System.IO
Imports Sydatra.Logging

''' <summary>
''' A report generated from a stored template, for the entity given as its context. The kind of
''' report is chosen by the template file's extension.
''' </summary>
Public MustInherit Class ReportBase
    Implements IReport

    Protected Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ReportBase)()

    ''' <summary>
    ''' Lookup ignores case, so "Report.DOCX" maps the same as "report.docx".
    ''' </summary>
    Private Shared ReadOnly ExtMap As New Dictionary(Of String, Func(Of ReportTemplate, ReportBase))(StringComparer.OrdinalIgnoreCase) From {
        {".docx", Function(report) New GenericWordReport(report)},
        {".xlsx", Function(report) New GenericExcelReport(report)},
        {".xlsm", Function(report) New GenericExcelReport(report)},
        {".xml", Function(report) New GenericXmlReport(report)}
    }

    Protected ReadOnly Property Report As ReportTemplate

    ''' <summary>The entity the report is generated for; Nothing when there is none.</summary>
    Protected Property ContextID As Integer?

    Protected Sub New(report As ReportTemplate)
        Me.Report = report
    End Sub

    Public MustOverride Function Export() As MemoryStream Implements IReport.Export

    Public MustOverride Sub Export(path As String) Implements IReport.Export

    Public MustOverride Function GetReportMimeType() As String Implements IReport.GetReportMimeType

    ''' <summary>
    ''' The report's name with the extension of what it writes, e.g. "Summary.xlsx".
    ''' </summary>
    Public Overridable Function GetReportFileName() As String Implements IReport.GetReportFileName
        Return Report.Name & Path.GetExtension(Report.TemplateName)
    End Function

    Public Overridable Sub SetContext(ctx As Object) Implements IReport.SetContext
        ContextID = If(ctx Is Nothing, New Integer?(), CInt(ctx))
    End Sub

    Public Shared Function HasValidExtension(fileName As String) As Boolean
        Return ExtMap.ContainsKey(Path.GetExtension(fileName))
    End Function

    ''' <summary>
    ''' A rule script report runs its script; any other template without a file, or with an
    ''' unsupported extension, throws NotSupportedException.
    ''' </summary>
    Public Shared Function CreateReport(report As ReportTemplate) As IReport
        If report.ReportType = LorroZa.Services.Reports.ReportType.RuleScript Then Return New RulesReport(report)

        Dim ext = If(Path.GetExtension(report.TemplateName), String.Empty)
        Dim create As Func(Of ReportTemplate, ReportBase) = Nothing

        If Not ExtMap.TryGetValue(ext, create) Then
            Throw New NotSupportedException(String.Format("Report extension '{0}' is not supported!", ext))
        End If

        Return create(report)
    End Function

End Class
