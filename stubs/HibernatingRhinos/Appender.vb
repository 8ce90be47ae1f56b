' Stand-in for the NHibernate Profiler's appender (HibernatingRhinos), which is not to be had here.
' The profiler is a separate desktop program that the appender sends NHibernate's statements to;
' with no profiler to send to, starting, flushing and stopping the appender do nothing.
Namespace HibernatingRhinos.Profiler.Appender

    Public NotInheritable Class ProfilerInfrastructure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing is queued without a profiler to send to, so there is nothing to flush.
        ''' </summary>
        Public Shared Sub FlushAllMessages()
        End Sub

    End Class

End Namespace

Namespace HibernatingRhinos.Profiler.Appender.NHibernate

    Public NotInheritable Class NHibernateProfiler

        Private Sub New()
        End Sub

        Public Shared Sub Initialize()
        End Sub

        Public Shared Sub Shutdown()
        End Sub

    End Class

End Namespace
