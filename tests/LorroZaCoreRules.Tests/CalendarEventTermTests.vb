Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports LorroZa.Core.Rules.Internals

''' <summary>
''' The calendar-event term, compiled by EntityRuleEngine and evaluated on an EntityContext: its value is the
''' iCalendar document of one event.
''' </summary>
Public Class CalendarEventTermTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test; InitFactory makes
    ''' the session factory only when none exists yet, so repeated calls do no work.
    ''' </summary>
    Public Sub New()
        Installed.InitFactory()
    End Sub

    ''' <summary>
    ''' Wraps the script in a rules root, compiles it and executes it once on a fresh context with
    ''' default arguments, then hands back that context so the test can read what the rules left in
    ''' it, such as Alerts.
    ''' </summary>
    Private Shared Function Run(script As String) As EntityContext
        Dim rules = EntityRuleEngine.Instance.Compile(New RuleSource(Nothing, "test", "<rules>" & script & "</rules>"))
        Dim ctx As New EntityContext(New EntityContextArgs())
        rules.Execute(ctx)
        Return ctx
    End Function

    <Fact>
    Public Sub CalendarEventWritesTheEventInItsTimeZoneWithOrganizerAttendeesAndReminder()
        Using New CoreSession()
            Dim ctx = Run("<alert><calendar-event tz=""Europe/Paris"">
                             <organizer text=""boss@example.com""/>
                             <required rsvp=""true""><string value=""ann@example.com""/><string value=""boss@example.com""/></required>
                             <optional><string value=""bob@example.com; ANN@example.com""/></optional>
                             <subject text="" Review; budget, Q3 ""/>
                             <location text=""Room 1""/>
                             <start text=""2027-07-01 09:00""/>
                             <duration text=""01:30""/>
                             <reminder text=""-00:15:00""/>
                           </calendar-event></alert>")

            ' The alert action yields exactly one alert, and its text is the whole iCalendar
            ' document.
            Dim ics = Assert.Single(ctx.Alerts)
            ' Lines are split on CRLF only, so each assertion below matches one whole content
            ' line.
            Dim lines = ics.Split({vbCrLf}, StringSplitOptions.None)
            Assert.Equal("BEGIN:VCALENDAR", lines.First())
            ' The leading and trailing spaces of the subject are gone, and its semicolon and comma
            ' are escaped with a backslash.
            Assert.Contains("SUMMARY:Review\; budget\, Q3", lines)
            Assert.Contains("LOCATION:Room 1", lines)
            Assert.Contains("DTSTART;TZID=Europe/Paris:20270701T090000", lines)
            ' The end is the start plus the duration, 09:00 + 01:30 = 10:30, written in the same
            ' zone.
            Assert.Contains("DTEND;TZID=Europe/Paris:20270701T103000", lines)
            Assert.Contains("TZID:Europe/Paris", lines)
            ' In July, Paris is on summer time, so the zone's offset is +0200.
            Assert.Contains("TZOFFSETTO:+0200", lines)
            Assert.Contains("ORGANIZER:mailto:boss@example.com", lines)
            ' The organizer is no attendee, and an address that is required is not also optional.
            Assert.Equal({"ATTENDEE;ROLE=REQ-PARTICIPANT;RSVP=TRUE:mailto:ann@example.com",
                          "ATTENDEE;ROLE=OPT-PARTICIPANT;RSVP=FALSE:mailto:bob@example.com"},
                         lines.Where(Function(l) l.StartsWith("ATTENDEE")))
            ' A reminder of -00:15:00 becomes a trigger fifteen minutes before the start.
            Assert.Contains("TRIGGER:-PT15M", lines)
            Assert.Contains("END:VALARM", lines)
        End Using
    End Sub

    <Fact>
    Public Sub CalendarEventRefusesAnUnknownTimeZoneWhenCompiled()
        Using New CoreSession()
            ' The unknown zone is refused while compiling, so Run never reaches Execute.
            Dim ex = Assert.ThrowsAny(Of RuleException)(
                Sub() Run("<alert><calendar-event tz=""Nowhere/Nothing"">
                             <subject text=""x""/><start text=""2027-07-01 09:00""/><duration text=""01:00""/>
                           </calendar-event></alert>"))

            Assert.Contains("Invalid time zone: Nowhere/Nothing", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub APositiveReminderFiresBeforeTheStart()
        Using New CoreSession()
            Dim ctx = Run("<alert><calendar-event tz=""Europe/Paris"">
                             <organizer text=""boss@example.com""/><subject text=""x""/><location text=""Room 1""/><start text=""2027-07-01 09:00""/><duration text=""01:00""/>
                             <reminder text=""00:15:00""/>
                           </calendar-event></alert>")

            ' The positive reminder gives the same trigger as the negative one in the first test,
            ' so its sign does not change the direction.
            Assert.Contains("TRIGGER:-PT15M", Assert.Single(ctx.Alerts).Split({vbCrLf}, StringSplitOptions.None))
        End Using
    End Sub

End Class
