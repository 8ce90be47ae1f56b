Imports System.Globalization
Imports LorroZa.Services.Jobs

Namespace Jobs

  ''' <summary>
  ''' When a job runs (the schedule columns of table Job). GetExpression gives the six-field cron
  ''' form that jobs store: minute, hour, day of month, month, day of week and year, no seconds.
  ''' </summary>
  Public Class JobSchedule

    ''' <summary>
    ''' Cron's day names in the order of the Weekdays flags, Monday (&amp;H1) to Sunday (&amp;H40).
    ''' </summary>
    Private Shared ReadOnly DayNames As String() = {"MON", "TUE", "WED", "THU", "FRI", "SAT", "SUN"}

#Region " Properties "

    Public Property Paused As Boolean

    Public Property StartAt As Date?

    Public Property EndAt As Date?

    Public Property Summary As String

    Public Property Recurrence As Recurrence

    Public Property Year As Integer?

    Public Property Month As Integer?

    Public Property Day As Integer?

    Public Property Hour As Integer?

    Public Property Minute As Integer

    Public Property Days As Weekdays?

    ''' <summary>
    ''' For Hourly, the hours between runs; none is every hour.
    ''' </summary>
    Public Property Increment As Integer?

    ''' <summary>
    ''' For Custom, the cron expression itself.
    ''' </summary>
    Public Property Expression As String

#End Region

#Region " Methods "

    ''' <summary>
    ''' The cron expression of the schedule; Nothing for OnDemand.
    ''' </summary>
    Public Function GetExpression() As String
      Dim hr As Integer = Me.Hour.GetValueOrDefault()
      Select Case Me.Recurrence
        Case Recurrence.Once
          Return $"{Me.Minute} {hr} {Me.Day} {Me.Month} ? {Me.Year}"
        Case Recurrence.Yearly
          Return $"{Me.Minute} {hr} {Me.Day} {Me.Month} ? *"
        Case Recurrence.Monthly
          Return $"{Me.Minute} {hr} {Me.Day} * ? *"
        Case Recurrence.Weekly
          Return $"{Me.Minute} {hr} ? * {GetDayNames()} *"
        Case Recurrence.Daily
          Return $"{Me.Minute} {hr} * * ? *"
        Case Recurrence.Hourly
          Dim hours As String = If(Me.Increment.HasValue, $"0/{Me.Increment}", "*")
          Return $"{Me.Minute} {hours} * * ? *"
        Case Recurrence.Custom
          Return Me.Expression
        Case Else
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' Sets Summary, the schedule told in words; a custom expression takes the name saved for it
    ''' in map, else the expression itself.
    ''' </summary>
    Public Sub UpdateSummary(map As JobExpressions)
      Dim time As String = New Date(2000, 1, 1, Me.Hour.GetValueOrDefault(), Me.Minute, 0).ToString("h:mm tt", CultureInfo.InvariantCulture)
      Select Case Me.Recurrence
        Case Recurrence.Once
          Me.Summary = $"Once on {New Date(Me.Year.Value, Me.Month.Value, Me.Day.Value).ToString("d", CultureInfo.InvariantCulture)} at {time}"
        Case Recurrence.Yearly
          Me.Summary = $"Yearly on {CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(Me.Month.Value)} {Me.Day} at {time}"
        Case Recurrence.Monthly
          Me.Summary = $"Monthly on day {Me.Day} at {time}"
        Case Recurrence.Weekly
          Me.Summary = $"Weekly on {GetDayNames()} at {time}"
        Case Recurrence.Daily
          Me.Summary = $"Daily at {time}"
        Case Recurrence.Hourly
          Me.Summary = If(Me.Increment.HasValue, $"Every {Me.Increment} hours", "Hourly") & $" at {Me.Minute} minutes past the hour"
        Case Recurrence.Custom
          Dim name As String = Nothing
          If map Is Nothing OrElse Me.Expression Is Nothing OrElse Not map.TryGetValue(Me.Expression, name) Then name = Me.Expression
          Me.Summary = name
        Case Else
          Me.Summary = "On demand"
      End Select
    End Sub

    Private Function GetDayNames() As String
      Dim flags As Integer = CInt(Me.Days.GetValueOrDefault())
      Dim names As New List(Of String)
      For i As Integer = 0 To DayNames.Length - 1
        If (flags And (1 << i)) <> 0 Then names.Add(DayNames(i))
      Next
      Return String.Join(",", names)
    End Function

#End Region

  End Class

End Namespace
