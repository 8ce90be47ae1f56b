Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Rules.Jobs
Imports LorroZa.Services.Jobs

''' <summary>
''' A job's schedule as the scheduler takes it: the cron expression that the schedule gives, and the
''' run times of the trigger that JobManager builds from it.
''' </summary>
Public Class JobScheduleTests

    ''' <summary>
    ''' Builds an unsaved job with only its recurrence set; each test fills in the rest of the
    ''' schedule.
    ''' </summary>
    Private Shared Function NewJob(recurrence As Recurrence) As Job
        Dim item As New Job("Nightly", Nothing)
        item.Schedule.Recurrence = recurrence
        Return item
    End Function

    <Fact>
    Public Sub WeeklyScheduleRunsOnItsDaysAtItsTime()
        Dim item = NewJob(Recurrence.Weekly)
        item.Schedule.Days = Weekdays.Monday Or Weekdays.Friday
        item.Schedule.Hour = 8
        item.Schedule.Minute = 30

        Dim expr = item.Schedule.GetExpression()
        ' The fields read minute, hour, day of month, month, day of week and year, and '?' leaves
        ' the day of month open because days of the week are given.
        Assert.Equal("30 8 ? * MON,FRI *", expr)
        ' Validate returns a valid expression unchanged.
        Assert.Equal(expr, ExpressionValidator.Validate(expr))

        Dim times = JobManager.GetFireTimes(item, 6).ToList()
        Assert.NotEmpty(times)
        Assert.All(times, Sub(t)
                              Assert.Contains(t.DayOfWeek, {DayOfWeek.Monday, DayOfWeek.Friday})
                              Assert.Equal(New TimeSpan(8, 30, 0), t.TimeOfDay)
                              Assert.True(t > Date.Now)
                          End Sub)
    End Sub

    <Fact>
    Public Sub RecurringScheduleStopsAtItsEnd()
        Dim item = NewJob(Recurrence.Daily)
        item.Schedule.Hour = 23
        item.Schedule.Minute = 59
        ' The end is midnight three days ahead. A 23:59 daily run can fire today, tomorrow and the
        ' day after, so it fires two or three times, depending on whether today's 23:59 has
        ' already passed.
        item.Schedule.EndAt = Date.Today.AddDays(3)

        Assert.Equal("59 23 * * ? *", item.Schedule.GetExpression())
        Dim times = JobManager.GetFireTimes(item, 10).ToList()
        Assert.InRange(times.Count, 2, 3)
        Assert.All(times, Sub(t) Assert.True(t < item.Schedule.EndAt.Value))
    End Sub

    <Fact>
    Public Sub OnceInThePastNeverRuns()
        Dim item = NewJob(Recurrence.Once)
        Dim last = Date.Today.AddYears(-1)
        item.Schedule.Year = last.Year
        item.Schedule.Month = last.Month
        item.Schedule.Day = last.Day
        item.Schedule.Hour = 6

        ' A one-off schedule fills day, month and year, puts '?' in the day of the week, and
        ' leaves the unset minute at 0.
        Assert.Equal($"0 6 {last.Day} {last.Month} ? {last.Year}", item.Schedule.GetExpression())
        ' A date a year back has no fire time after now, so no time comes back.
        Assert.Empty(JobManager.GetFireTimes(item, 1))
    End Sub

    <Fact>
    Public Sub SteppedRangesAndYearStepsAreValidExpressions()
        ' A stepped range in the minute field and a year step are both accepted and returned as
        ' given.
        Assert.Equal("0-30/10 8 * * ? */2", ExpressionValidator.Validate("0-30/10 8 * * ? */2"))
    End Sub

End Class
