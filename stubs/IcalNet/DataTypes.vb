' Stand-in for Ical.Net's CalDateTime, Organizer, Attendee and Trigger (Ical.Net can't be had here: its served
' 5.x needs Portable.System.DateTimeOnly, which is not served). Only what CalendarEventTerm calls.
Namespace DataTypes

    ''' <summary>
    ''' A date-time read as wall-clock time in the time zone named by TzId.
    ''' </summary>
    Public Class CalDateTime

        Public Sub New(value As DateTime, tzId As String)
            Me.Value = value
            Me.TzId = tzId
        End Sub

        Friend ReadOnly Property Value As DateTime
        Friend ReadOnly Property TzId As String

    End Class

    ''' <summary>
    ''' The ORGANIZER: a calendar user address (mailto: URI).
    ''' </summary>
    Public Class Organizer

        Public Property Value As Uri

    End Class

    ''' <summary>
    ''' An ATTENDEE: a calendar user address with its ROLE and RSVP parameters.
    ''' </summary>
    Public Class Attendee

        Public Property Role As String
        Public Property Rsvp As Boolean
        Public Property Value As Uri

    End Class

    ''' <summary>
    ''' An alarm's TRIGGER: a duration relative to the event's start.
    ''' </summary>
    Public Class Trigger

        Public Sub New(duration As TimeSpan)
            Me.Duration = duration
        End Sub

        Friend ReadOnly Property Duration As TimeSpan

    End Class

End Namespace
