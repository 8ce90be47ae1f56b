Imports log4net.Core

''' <summary>
''' A log4net logger that also writes at the Trace level.
''' </summary>
Public Class Logger
    Inherits LogImpl
    Implements ILog

    ''' <summary>
    ''' The wrapped ILogger is shared with LogImpl, which supplies the standard levels.
    ''' </summary>
    Public Sub New(logger As ILogger)
        MyBase.New(logger)
    End Sub

    Public ReadOnly Property IsTraceEnabled As Boolean Implements ILog.IsTraceEnabled
        Get
            ' This is true only when the configured threshold admits log4net's Trace level, which
            ' lies below Debug.
            Return Logger.IsEnabledFor(Level.Trace)
        End Get
    End Property

    Public Sub TraceFormat(format As String, ParamArray args As Object()) Implements ILog.TraceFormat
        ' Formatting happens only after the level check. GetType(Logger) marks the boundary, so
        ' log4net reports the caller's location.
        If IsTraceEnabled Then Logger.Log(GetType(Logger), Level.Trace, String.Format(format, args), Nothing)
    End Sub

    Public Overloads Sub WarnFormat(ex As Exception, format As String, ParamArray args As Object()) Implements ILog.WarnFormat
        ' Puts the exception first, unlike the inherited overloads, and attaches it to the
        ' formatted message.
        If IsWarnEnabled Then Warn(String.Format(format, args), ex)
    End Sub

End Class
