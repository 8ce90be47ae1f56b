Namespace Jobs
    ''' <summary>
    ''' Represents an item in the history.
    ''' </summary>
    Public NotInheritable Class JobHistoryUIO

        ''' <summary>
        ''' Gets or sets the event id.
        ''' </summary>
        Public Property EventId As Guid

        ''' <summary>
        ''' Gets or sets the icon that represents the outcome of the event.
        ''' </summary>
        Public Property Icon As String

        ''' <summary>
        ''' Gets or sets the date the notification was fired.
        ''' </summary>
        Public Property DateStarted As Date
    End Class
End Namespace
