''' <summary>
''' The program's logger: log4net's ILog with the Trace level added.
''' </summary>
Public Interface ILog
    Inherits log4net.ILog

    ReadOnly Property IsTraceEnabled As Boolean

    Sub TraceFormat(format As String, ParamArray args As Object())

    Overloads Sub WarnFormat(ex As Exception, format As String, ParamArray args As Object())

End Interface
