''' <summary>
''' Dictionary of report values keyed by string, used as a report's context.
''' </summary>
Public Class ReportValueCollectionUIO
    Inherits Dictionary(Of String, ReportValueUIO)
End Class
