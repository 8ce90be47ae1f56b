' Result of rendering a report: its content, context values, report identity, optional entity and
' theming flag.
Namespace Reports
    Public Class RenderedReportUIO
        Public Property Content As String
        Public Property Context As New ReportValueCollectionUIO
        Public Property EntityId As Integer?
        Public Property ReportId As Integer
        Public Property ReportName As String
        Public Property Themed As Boolean
    End Class
End Namespace
