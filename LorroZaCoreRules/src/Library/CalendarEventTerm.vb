' Produces an iCalendar text document holding one event, built from the node's sub-terms each time
' the term's string value is requested. The time zone is resolved once in the constructor. Each
' evaluation then builds a Calendar, adds that zone, fills one CalendarEvent through a fixed
' sequence of setters and serializes the result with Ical.Net's CalendarSerializer. An optional
' sub-term that is present must evaluate to a non-blank value, otherwise a RuleException names its
' node. Attendee lists come from AddressList sub-terms and are de-duplicated case-insensitively
' against each other and against the organizer.
Imports Ical.Net
Imports Ical.Net.CalendarComponents
Imports Ical.Net.DataTypes
Imports Ical.Net.Serialization
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Notifications
Imports LorroZa.Core.Security
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class CalendarEventTerm
  Inherits StringTerm

  ''' <summary>
  ''' Canonical Id of the resolved system time zone. Both event times are tagged with it, and the
  ''' calendar carries the same zone definition.
  ''' </summary>
  Private ReadOnly TimeZoneID As String
  Private ReadOnly NameTerm As Term
  Private ReadOnly OrganizerTerm As Term
  Private ReadOnly RequiredTerm As Term
  Private ReadOnly OptionalTerm As Term
  Private ReadOnly SubjectTerm As Term
  Private ReadOnly LocationTerm As Term
  Private ReadOnly BodyTerm As Term
  Private ReadOnly StartTerm As Term
  Private ReadOnly DurationTerm As Term
  Private ReadOnly ReminderTerm As Term

  Private Sub New(node As TreeNode)
    MyBase.New(node)
    ' The "tz" attribute defaults to the machine's local zone. An unknown id fails when the term
    ' is built, not when it is evaluated.
    Dim tz As String = node.GetString("tz", TimeZoneInfo.Local.Id)
    Try
      TimeZoneID = TimeZoneInfo.FindSystemTimeZoneById(tz).Id
    Catch ex As TimeZoneNotFoundException
      Throw New RuleException(node, ex, "Invalid time zone: {0}", tz)
    End Try
    NameTerm = node.GetTerm("name", False)
    OrganizerTerm = node.GetTerm("organizer", False)
    RequiredTerm = node.GetTerm("required", False)
    OptionalTerm = node.GetTerm("optional", False)
    ' Subject, start and duration are requested with True and are read later without a Nothing
    ' check, unlike the other sub-terms.
    SubjectTerm = node.GetTerm("subject", True)
    LocationTerm = node.GetTerm("location", False)
    BodyTerm = node.GetTerm("body", False)
    StartTerm = node.GetTerm("start", True)
    DurationTerm = node.GetTerm("duration", True)
    ReminderTerm = node.GetTerm("reminder", False)
  End Sub

  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim cal As Calendar = CreateCalendar(ctx)
    Return New CalendarSerializer().SerializeToString(cal)
  End Function

  Private Function CreateCalendar(ctx As Context) As Calendar
    Dim cal As New Calendar

    If NameTerm IsNot Nothing Then
      Dim name As String = NameTerm.GetString(ctx)
      If String.IsNullOrWhiteSpace(name) Then
        Throw New RuleException(
            NameTerm.Node,
            "Name term must have a value."
        )
      End If
      name = name.Trim()
      ' The trimmed name is written both as NAME and as the X-WR-CALNAME extension property.
      cal.Properties.Add(New CalendarProperty("NAME", name))
      cal.Properties.Add(New CalendarProperty("X-WR-CALNAME", name))
    End If

    cal.AddTimeZone(TimeZoneID)

    cal.Events.Add(CreateEvent(ctx))

    Return cal
  End Function

  Private Function CreateEvent(ctx As Context) As CalendarEvent
    Dim ev As New CalendarEvent

    AddAttendees(ctx, ev)

    SetSubject(ctx, ev)

    SetLocation(ctx, ev)

    SetBody(ctx, ev)

    SetDates(ctx, ev)

    AddReminder(ctx, ev)

    Return ev
  End Function

  Private Sub AddAttendees(ctx As Context, ev As CalendarEvent)
    ' Both sets compare addresses with OrdinalIgnoreCase. With required "A@x" and optional
    ' "a@x,b@y", the optional set is left with just "b@y".
    Dim required As HashSet(Of String) = GetAttendees(ctx, True)
    Dim [optional] As HashSet(Of String) = GetAttendees(ctx, False)
    'Remove any addresses in required from optional.
    [optional].RemoveWhere(Function(x) required.Contains(x))

    Dim org As String = GetOrganizer(ctx)
    'Remove organizer from either list, if necessary.
    required.Remove(org)
    [optional].Remove(org)

    ' An organizer is attached only when at least one attendee remains after the removals.
    If required.Count > 0 OrElse [optional].Count > 0 Then
      ev.Organizer = New Organizer() With {
          .Value = New Uri($"mailto:{org}")
      }
    End If

    ' A non-empty set implies the matching sub-term exists, because GetAttendees returns an empty
    ' set when that term is Nothing. So the Node read here never goes through Nothing.
    If required.Count > 0 Then 'There is at least one required attendee.
      AddAttendees(ev, required, RequiredTerm.Node, True)
    End If

    If [optional].Count > 0 Then 'There is at least one optional attendee.
      AddAttendees(ev, [optional], OptionalTerm.Node, False)
    End If
  End Sub

  Private Function GetAttendees(ctx As Context, required As Boolean) As HashSet(Of String)
    Dim attTerm As Term = If(required, RequiredTerm, OptionalTerm)
    Dim attnds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    If attTerm IsNot Nothing Then
      Dim addrList As String = attTerm.GetString(ctx)
      If String.IsNullOrWhiteSpace(addrList) Then
        If required Then
          Throw New RuleException(
              attTerm.Node,
              "Required term must have a value."
          )
        Else
          Throw New RuleException(
              attTerm.Node,
              "Optional term must have a value."
          )
        End If
      End If

      ' The address text is split by MailClient.ToAddressList and added to the set, so repeated
      ' addresses collapse to one entry.
      Dim attnlst As List(Of String) = MailClient.ToAddressList(addrList)

      For Each attn As String In attnlst
        attnds.Add(attn)
      Next
    End If
    Return attnds
  End Function

  Private Function GetOrganizer(ctx As Context) As String
    Dim org As String = Nothing
    If OrganizerTerm IsNot Nothing Then
      org = OrganizerTerm.GetString(ctx)
      If String.IsNullOrWhiteSpace(org) Then
        Throw New RuleException(
            OrganizerTerm.Node,
            "Organizer term must have a value."
        )
      End If
    End If
    ' With no organizer sub-term, the current user's email is used.
    If String.IsNullOrWhiteSpace(org) Then
      org = User.GetCurrentUser().Email
    End If

    Return org
  End Function

  Private Sub AddAttendees(ev As CalendarEvent, addrs As HashSet(Of String), node As TreeNode, required As Boolean)
    ' Role values follow the iCalendar ROLE parameter. The RSVP flag comes from the list node's
    ' own "rsvp" attribute and applies to every address in that list.
    Dim role As String = If(required, "REQ-PARTICIPANT", "OPT-PARTICIPANT")

    Dim rsvp As Boolean = node.GetBoolean("rsvp", False)

    For Each addr As String In addrs
      Dim attnd As New Attendee() With {
          .Role = role,
          .Rsvp = rsvp,
          .Value = New Uri($"mailto:{addr}")
      }

      ev.Attendees.Add(attnd)
    Next
  End Sub

  Private Sub AddReminder(ctx As Context, ev As CalendarEvent)
    If ReminderTerm Is Nothing Then Return

    Dim sVal As String = ReminderTerm.GetString(ctx)
    If String.IsNullOrWhiteSpace(sVal) Then
      Throw New RuleException(
          ReminderTerm.Node,
          "Reminder term must have a value."
      )
    End If

    Dim tsVal As TimeSpan
    ' TimeSpan.TryParse accepts forms such as "00:15:00" or "1.00:00:00". The parsed value becomes
    ' a trigger relative to the event start and always fires before the start, whatever its sign.
    If Not TimeSpan.TryParse(sVal, tsVal) Then
      Throw New RuleException(
          Node,
          "Invalid reminder format: {0}",
          sVal
      )
    End If

    ' For example, "00:15:00" becomes a trigger of minus fifteen minutes.
    Dim alm As New Alarm() With {
        .Action = "DISPLAY",
        .Description = "Reminder",
        .Trigger = New Trigger(tsVal.Duration().Negate())
    }

    ev.Alarms.Add(alm)
  End Sub

  Private Sub SetSubject(ctx As Context, ev As CalendarEvent)
    Dim subject As String = SubjectTerm.GetString(ctx)
    If String.IsNullOrWhiteSpace(subject) Then
      Throw New RuleException(
          SubjectTerm.Node,
          "Subject term must have a value."
      )
    End If
    ev.Summary = subject.Trim()
  End Sub

  Private Sub SetLocation(ctx As Context, ev As CalendarEvent)
    If LocationTerm Is Nothing Then Return

    Dim loc As String = LocationTerm.GetString(ctx)
    If String.IsNullOrWhiteSpace(loc) Then
      Throw New RuleException(
          LocationTerm.Node,
          "Location term must have a value."
      )
    End If
    ev.Location = loc.Trim()
  End Sub

  Private Sub SetBody(ctx As Context, ev As CalendarEvent)
    If BodyTerm Is Nothing Then Return

    Dim sBody As String = BodyTerm.GetString(ctx)
    If String.IsNullOrWhiteSpace(sBody) Then
      Throw New RuleException(
          BodyTerm.Node,
          "Body term must have a value."
      )
    End If
    Dim body As String = sBody.Trim()

    ev.Description = body
    ' The same trimmed text is stored as the plain description and again as an X-ALT-DESC property
    ' typed text/html.
    ev.AddProperty(New CalendarProperty("X-ALT-DESC;FMTTYPE=text/html", body))
  End Sub

  Private Sub SetDates(ctx As Context, ev As CalendarEvent)
    Dim startVal As DateTime? = StartTerm.GetDate(ctx)
    If Not startVal.HasValue Then
      Throw New RuleException(
          StartTerm.Node,
          "Start term must have a value."
      )
    End If

    Dim sVal As String = DurationTerm.GetString(ctx)
    If String.IsNullOrWhiteSpace(sVal) Then
      Throw New RuleException(
          DurationTerm.Node,
          "Duration term must have a value."
      )
    End If
    Dim duVal As TimeSpan
    If Not TimeSpan.TryParse(sVal.Trim(), duVal) Then
      Throw New RuleException(
          Node,
          "Invalid duration format: {0}",
          sVal
      )
    End If
    ' End is start plus the parsed duration, so a start of 09:00 with "01:30:00" gives 10:30. Both
    ' values are wrapped as CalDateTime in TimeZoneID, so their clock times are read in that zone.
    Dim endVal As DateTime = startVal.Value.Add(duVal)

    ev.Start = New CalDateTime(startVal.Value, TimeZoneID)
    ev.End = New CalDateTime(endVal, TimeZoneID)
  End Sub

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      ' Required and optional are parsed with the AddressList factory, so each arrives as one
      ' comma-joined string. The other sub-terms are plain string terms.
      MyBase.New("calendar-event", 3, 10)
      RegisterStringTerm("name")
      RegisterStringTerm("organizer")
      RegisterLocalTerm("required", AddressList.Factory.Instance)
      RegisterLocalTerm("optional", AddressList.Factory.Instance)
      RegisterStringTerm("subject")
      RegisterStringTerm("location")
      RegisterStringTerm("body")
      RegisterStringTerm("start")
      RegisterStringTerm("duration")
      RegisterStringTerm("reminder")
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New CalendarEventTerm(node)
    End Function
  End Class
End Class
End Namespace
