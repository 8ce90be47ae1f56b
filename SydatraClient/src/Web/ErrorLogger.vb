Namespace Web

    ''' <summary>
    ''' Reports the errors that the web client handles: to the trace, and through the event
    ''' logger that the application sets (SetEventLogger), once it is set.
    ''' </summary>
    Public NotInheritable Class ErrorLogger

        Private Shared _eventLogger As Action(Of Exception)

        Private Sub New()
        End Sub

        Public Shared Sub SetEventLogger(eventLogger As Action(Of Exception))
            _eventLogger = eventLogger
        End Sub

        ''' <summary>
        ''' T names the source of the error in the trace.
        ''' </summary>
        Public Shared Sub Log(Of T)(ex As Exception)
            Diagnostics.Trace.TraceError("{0}: {1}", GetType(T).FullName, ex)
            _eventLogger?.Invoke(ex)
        End Sub

    End Class

End Namespace
