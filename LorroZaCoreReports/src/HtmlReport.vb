Imports System.IO
Imports System.Text
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Rules

''' <summary>
''' A report generated as HTML: context values go in, and the values the report computes come out.
''' </summary>
Public MustInherit Class HtmlReport
    Inherits ReportBase
    Implements IHtmlReport

    ''' <summary>
    ''' Both collections stay Nothing until their setters run, and the getters return whatever was
    ''' last set.
    ''' </summary>
    Private ContextValues As ContextValueCollection
    Private ReportValues As ReportValueCollection

    Protected Sub New(report As ReportTemplate)
        MyBase.New(report)
    End Sub

    ''' <summary>
    ''' Each Export overload calls this again, so every export generates the report anew and nothing
    ''' is cached.
    ''' </summary>
    Public MustOverride Function GenerateReport() As String Implements IHtmlReport.GenerateReport

    ''' <summary>
    ''' Encoding.GetBytes writes no byte order mark, and a MemoryStream built over an array starts
    ''' at position 0.
    ''' </summary>
    Public Overrides Function Export() As MemoryStream
        Return New MemoryStream(Encoding.UTF8.GetBytes(GenerateReport()))
    End Function

    ''' <summary>
    ''' WriteAllText with Encoding.UTF8 writes a byte order mark, so the file has three leading
    ''' bytes that the stream form lacks.
    ''' </summary>
    Public Overrides Sub Export(path As String)
        File.WriteAllText(path, GenerateReport(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' The template's extension is ignored here, so a report named "Summary" gives "Summary.html".
    ''' </summary>
    Public Overrides Function GetReportFileName() As String
        Return Report.Name & ".html"
    End Function

    Public Overrides Function GetReportMimeType() As String
        Return "text/html"
    End Function

    Public Function GetContextValues() As ContextValueCollection Implements IHtmlReport.GetContextValues
        Return ContextValues
    End Function

    Public Sub SetContextValues(values As ContextValueCollection) Implements IHtmlReport.SetContextValues
        ContextValues = values
    End Sub

    Public Function GetReportValues() As ReportValueCollection Implements IHtmlReport.GetReportValues
        Return ReportValues
    End Function

    Public Sub SetReportValues(values As ReportValueCollection) Implements IHtmlReport.SetReportValues
        ReportValues = values
    End Sub

End Class
