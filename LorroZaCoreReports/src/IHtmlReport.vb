' Contract for reports that render HTML and exchange context values and report values with the
' caller.
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Rules

Public Interface IHtmlReport
    Inherits IReport

    Function GenerateReport() As String

    Function GetContextValues() As ContextValueCollection

    Sub SetContextValues(values As ContextValueCollection)

    Function GetReportValues() As ReportValueCollection

    Sub SetReportValues(values As ReportValueCollection)

End Interface
