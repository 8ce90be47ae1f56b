' Stand-in for Ical.Net's CalendarEvent and Alarm (Ical.Net can't be had here: its served 5.x needs
' Portable.System.DateTimeOnly, which is not served). Only what CalendarEventTerm calls.
Imports Ical.Net.DataTypes

Namespace CalendarComponents

    ''' <summary>
    ''' A VEVENT. Its UID and DTSTAMP are set when it is made.
    ''' </summary>
    Public Class CalendarEvent

        Friend ReadOnly Uid As String = Guid.NewGuid().ToString()
        Friend ReadOnly Stamp As DateTime = DateTime.UtcNow
        Friend ReadOnly Properties As New List(Of CalendarProperty)

        Public Property Summary As String
        Public Property Location As String
        Public Property Description As String
        Public Property Start As CalDateTime
        Public Property [End] As CalDateTime
        Public Property Organizer As Organizer
        Public ReadOnly Property Attendees As New List(Of Attendee)
        Public ReadOnly Property Alarms As New List(Of Alarm)

        Public Sub AddProperty(p As CalendarProperty)
            Properties.Add(p)
        End Sub

    End Class

    ''' <summary>
    ''' A VALARM of the event that holds it.
    ''' </summary>
    Public Class Alarm

        Public Property Action As String
        Public Property Description As String
        Public Property Trigger As Trigger

    End Class

End Namespace
