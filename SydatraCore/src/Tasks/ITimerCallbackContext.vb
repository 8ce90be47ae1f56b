Namespace Tasks

    ''' <summary>
    ''' Represents the mechanism for changing the period of the timer at runtime in Timer callback.
    ''' The implementation may discard any attempt to change the period.
    ''' </summary>
    Public Interface ITimerCallbackContext
        ''' <summary>
        ''' Changes the start time and the interval between method invocations for a timer, using values to measure time intervals.
        ''' </summary>
        ''' <param name="period">The new time interval between invocations of the callback method .</param>
        ''' <remarks>Please see <see cref="SmartThreadTimer"/> or <see cref="Core.Scheduler.SchedulerTask"/> to understand implementing class's purpose.</remarks>
        Sub Change(period As TimeSpan)
    End Interface
End Namespace
