' Contract for exporting a report to a stream or path, with naming and context.
Imports System.IO

Public Interface IReport

    Function Export() As MemoryStream

    Sub Export(path As String)

    Function GetReportFileName() As String

    Function GetReportMimeType() As String

    Sub SetContext(ctx As Object)

End Interface
