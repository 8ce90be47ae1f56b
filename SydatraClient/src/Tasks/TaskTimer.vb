Imports System.Threading

Namespace Tasks

    ''' <summary>
    ''' Runs Execute again and again in the background of the web process, once Start is called:
    ''' before each run a subclass may change the interval (in seconds) through
    ''' CheckExecutionInterval and SetExecutionInterval. A run that fails does not stop the timer.
    ''' </summary>
    Public MustInherit Class TaskTimer

        Private ReadOnly _lock As New Object
        Private _timer As Timer
        Private _interval As Integer = 30

        Public Sub Start()
            SyncLock _lock
                If _timer Is Nothing Then
                    _timer = New Timer(AddressOf Tick, Nothing, 0, Timeout.Infinite)
                End If
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock _lock
                If _timer IsNot Nothing Then
                    _timer.Dispose()
                    _timer = Nothing
                End If
            End SyncLock
        End Sub

        Protected MustOverride Sub Execute()

        Protected Overridable Sub CheckExecutionInterval()
        End Sub

        Protected Sub SetExecutionInterval(seconds As Integer)
            _interval = seconds
        End Sub

        Private Sub Tick(state As Object)
            Try
                CheckExecutionInterval()
                Execute()
            Catch ex As Exception
                Trace.TraceError(ex.ToString())
            End Try
            SyncLock _lock
                If _timer IsNot Nothing Then
                    _timer.Change(_interval * 1000, Timeout.Infinite)
                End If
            End SyncLock
        End Sub

    End Class

End Namespace
