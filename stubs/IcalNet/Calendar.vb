' Stand-in for Ical.Net's Calendar and CalendarProperty (Ical.Net can't be had here: its served 5.x needs
' Portable.System.DateTimeOnly, which is not served). Only what CalendarEventTerm calls.
Imports Ical.Net.CalendarComponents

''' <summary>
''' An iCalendar object: its own properties, the time zones its dates refer to, and its events.
''' CalendarSerializer writes it.
''' </summary>
Public Class Calendar

    Public ReadOnly Property Properties As New List(Of CalendarProperty)
    Public ReadOnly Property Events As New List(Of CalendarEvent)
    Friend ReadOnly Property TimeZones As New List(Of TimeZoneInfo)

    ''' <summary>
    ''' Adds a VTIMEZONE for the system time zone with this Id, once.
    ''' </summary>
    Public Sub AddTimeZone(tzId As String)
        Dim tz = TimeZoneInfo.FindSystemTimeZoneById(tzId)
        If Not TimeZones.Exists(Function(x) x.Id = tz.Id) Then TimeZones.Add(tz)
    End Sub

End Class

''' <summary>
''' A property written as NAME:VALUE; the name may carry parameters ("X-ALT-DESC;FMTTYPE=text/html"),
''' the value is text and is escaped when written.
''' </summary>
Public Class CalendarProperty

    Public Sub New(name As String, value As String)
        Me.Name = name
        Me.Value = value
    End Sub

    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Value As String

End Class
