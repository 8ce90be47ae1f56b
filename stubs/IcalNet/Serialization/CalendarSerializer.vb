' Stand-in for Ical.Net's CalendarSerializer (Ical.Net can't be had here: its served 5.x needs
' Portable.System.DateTimeOnly, which is not served). Writes a Calendar as an RFC 5545 iCalendar document.
Imports Ical.Net.CalendarComponents
Imports Ical.Net.DataTypes

Namespace Serialization

    ''' <summary>
    ''' Writes VCALENDAR, its properties, a VTIMEZONE per added time zone (its offsets over the years of the
    ''' events that refer to it), and each VEVENT with its VALARMs. Lines end in CRLF and are folded at 75
    ''' octets; text values are escaped.
    ''' </summary>
    Public Class CalendarSerializer

        Public Function SerializeToString(calendar As Calendar) As String
            Dim out As New StringBuilder
            WriteLine(out, "BEGIN:VCALENDAR")
            WriteLine(out, "VERSION:2.0")
            WriteLine(out, "PRODID:-//Ical.Net stand-in//EN")
            For Each p In calendar.Properties
                WriteLine(out, p.Name & ":" & EscapeText(p.Value))
            Next
            For Each tz In calendar.TimeZones
                WriteTimeZone(out, tz, calendar.Events)
            Next
            For Each ev In calendar.Events
                WriteEvent(out, ev)
            Next
            WriteLine(out, "END:VCALENDAR")
            Return out.ToString()
        End Function

        Private Shared Sub WriteEvent(out As StringBuilder, ev As CalendarEvent)
            WriteLine(out, "BEGIN:VEVENT")
            WriteLine(out, "UID:" & EscapeText(ev.Uid))
            WriteLine(out, "DTSTAMP:" & ev.Stamp.ToString("yyyyMMdd\THHmmss\Z", CultureInfo.InvariantCulture))
            WriteDate(out, "DTSTART", ev.Start)
            WriteDate(out, "DTEND", ev.End)
            WriteText(out, "SUMMARY", ev.Summary)
            WriteText(out, "LOCATION", ev.Location)
            WriteText(out, "DESCRIPTION", ev.Description)
            If ev.Organizer IsNot Nothing Then WriteLine(out, "ORGANIZER:" & ev.Organizer.Value.OriginalString)
            For Each a In ev.Attendees
                Dim line As New StringBuilder("ATTENDEE")
                If a.Role IsNot Nothing Then line.Append(";ROLE=").Append(ParamValue(a.Role))
                line.Append(";RSVP=").Append(If(a.Rsvp, "TRUE", "FALSE"))
                WriteLine(out, line.Append(":"c).Append(a.Value.OriginalString).ToString())
            Next
            For Each p In ev.Properties
                WriteLine(out, p.Name & ":" & EscapeText(p.Value))
            Next
            For Each alm In ev.Alarms
                WriteLine(out, "BEGIN:VALARM")
                WriteText(out, "ACTION", alm.Action)
                WriteText(out, "DESCRIPTION", alm.Description)
                If alm.Trigger IsNot Nothing Then WriteLine(out, "TRIGGER:" & FormatDuration(alm.Trigger.Duration))
                WriteLine(out, "END:VALARM")
            Next
            WriteLine(out, "END:VEVENT")
        End Sub

        Private Shared Sub WriteDate(out As StringBuilder, name As String, value As CalDateTime)
            If value Is Nothing Then Return
            Dim text = value.Value.ToString("yyyyMMdd\THHmmss", CultureInfo.InvariantCulture)
            If value.TzId IsNot Nothing Then
                WriteLine(out, name & ";TZID=" & ParamValue(value.TzId) & ":" & text)
            Else
                WriteLine(out, name & ":" & text & If(value.Value.Kind = DateTimeKind.Utc, "Z", ""))
            End If
        End Sub

        Private Shared Sub WriteText(out As StringBuilder, name As String, value As String)
            If value IsNot Nothing Then WriteLine(out, name & ":" & EscapeText(value))
        End Sub

        ''' <summary>
        ''' One observance from the day before the first year of the events in this zone, then one at each
        ''' change of its UTC offset up to the end of their last year (DTSTART in the local time before it).
        ''' </summary>
        Private Shared Sub WriteTimeZone(out As StringBuilder, tz As TimeZoneInfo, events As List(Of CalendarEvent))
            Dim years As New List(Of Integer)
            For Each ev In events
                For Each d In {ev.Start, ev.End}
                    If d IsNot Nothing AndAlso d.TzId = tz.Id Then years.Add(d.Value.Year)
                Next
            Next
            If years.Count = 0 Then years.Add(DateTime.UtcNow.Year)

            WriteLine(out, "BEGIN:VTIMEZONE")
            WriteLine(out, "TZID:" & tz.Id)
            Dim t = New DateTime(years.Min(), 1, 1, 0, 0, 0, DateTimeKind.Utc).AddDays(-1)
            Dim last = New DateTime(years.Max() + 1, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Dim offset = tz.GetUtcOffset(t)
            WriteObservance(out, tz.IsDaylightSavingTime(t), t + offset, offset, offset)
            While t < last
                Dim nextDay = t.AddDays(1)
                Dim nextOffset = tz.GetUtcOffset(nextDay)
                If nextOffset <> offset Then
                    ' The first minute of the day that has the new offset.
                    Dim lo = 0, hi = 1440
                    While hi - lo > 1
                        Dim mid = (lo + hi) \ 2
                        If tz.GetUtcOffset(t.AddMinutes(mid)) = offset Then lo = mid Else hi = mid
                    End While
                    Dim change = t.AddMinutes(hi)
                    WriteObservance(out, tz.IsDaylightSavingTime(change), change + offset, offset, nextOffset)
                    offset = nextOffset
                End If
                t = nextDay
            End While
            WriteLine(out, "END:VTIMEZONE")
        End Sub

        Private Shared Sub WriteObservance(out As StringBuilder, daylight As Boolean, start As DateTime, offsetFrom As TimeSpan, offsetTo As TimeSpan)
            Dim kind = If(daylight, "DAYLIGHT", "STANDARD")
            WriteLine(out, "BEGIN:" & kind)
            WriteLine(out, "DTSTART:" & start.ToString("yyyyMMdd\THHmmss", CultureInfo.InvariantCulture))
            WriteLine(out, "TZOFFSETFROM:" & FormatOffset(offsetFrom))
            WriteLine(out, "TZOFFSETTO:" & FormatOffset(offsetTo))
            WriteLine(out, "END:" & kind)
        End Sub

        Private Shared Function FormatOffset(offset As TimeSpan) As String
            Dim sign = If(offset < TimeSpan.Zero, "-", "+")
            Dim d = offset.Duration()
            Return sign & d.Hours.ToString("00") & d.Minutes.ToString("00") & If(d.Seconds <> 0, d.Seconds.ToString("00"), "")
        End Function

        ''' <summary>
        ''' An RFC 5545 duration, e.g. -PT15M, P1D, P1DT2H30M, PT0S.
        ''' </summary>
        Private Shared Function FormatDuration(value As TimeSpan) As String
            Dim sb As New StringBuilder
            If value < TimeSpan.Zero Then sb.Append("-"c)
            Dim d = value.Duration()
            sb.Append("P"c)
            If d.Days > 0 Then sb.Append(d.Days).Append("D"c)
            If d.Hours > 0 OrElse d.Minutes > 0 OrElse d.Seconds > 0 OrElse d.Days = 0 Then
                sb.Append("T"c)
                If d.Hours > 0 Then sb.Append(d.Hours).Append("H"c)
                If d.Minutes > 0 OrElse (d.Hours > 0 AndAlso d.Seconds > 0) Then sb.Append(d.Minutes).Append("M"c)
                If d.Seconds > 0 OrElse (d.Hours = 0 AndAlso d.Minutes = 0) Then sb.Append(d.Seconds).Append("S"c)
            End If
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' TEXT escaping: backslash, semicolon, comma and line breaks.
        ''' </summary>
        Private Shared Function EscapeText(value As String) As String
            Return value.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,") _
                .Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")
        End Function

        ''' <summary>
        ''' A parameter value, quoted when it holds ":", ";" or ","; a double quote can't be carried.
        ''' </summary>
        Private Shared Function ParamValue(value As String) As String
            value = value.Replace("""", "")
            Return If(value.IndexOfAny({":"c, ";"c, ","c}) >= 0, """" & value & """", value)
        End Function

        ''' <summary>
        ''' Writes a content line ending in CRLF, folded so that no line is longer than 75 octets of UTF-8
        ''' (a continuation line starts with a space); a character is never split.
        ''' </summary>
        Private Shared Sub WriteLine(out As StringBuilder, line As String)
            Dim octets = 0
            Dim i = 0
            While i < line.Length
                Dim n = If(Char.IsHighSurrogate(line(i)) AndAlso i + 1 < line.Length, 2, 1)
                Dim size = Encoding.UTF8.GetByteCount(line.Substring(i, n))
                If octets + size > 75 Then
                    out.Append(vbCrLf).Append(" "c)
                    octets = 1
                End If
                out.Append(line, i, n)
                octets += size
                i += n
            End While
            out.Append(vbCrLf)
        End Sub

    End Class

End Namespace
