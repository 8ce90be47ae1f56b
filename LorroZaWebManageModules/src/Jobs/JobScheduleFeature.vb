' Edits a job's schedule. Load copies the target schedule into properties and derives a display
' time and a single calendar date; Save folds that date back into Day, Month and Year before
' writing every field to the target. The chosen Recurrence decides which fields apply, through the
' Require predicates that the Ignore and Required modifiers name as strings. SetInitializationData
' supplies the recurrence and month lists under the keys the ListEditor attributes use, and the
' custom-expression choices come from the job settings service on each Load.
Imports LorroZa.Services.Jobs
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Jobs

<ResourceAssignment(GetType(Web.Resources.Features), "JobSchedule")>
Public Class JobScheduleFeature
    Inherits Feature(Of JobUIO)

    ''' <summary>
    ''' Created with each feature instance and used only by LoadCustomSchedules.
    ''' </summary>
    Private _jobSettingsService As IJobSettingsService = New JobSettingsServiceClient()

    Public Sub New(target As TargetContext)
        MyBase.New(target)
        Expressions = New List(Of Object)()
    End Sub

    <Editors.Modifiers.OnChangePostback(False)>
    <Editors.Modifiers.Order(1)>
    <ListEditor("recurrence")>
    Public Property Recurrence() As Recurrence

    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Ignore("RequireDate", False)>
    <Editors.Modifiers.MapErrorCodes({9, 10, 11})>
    <DateEditor()>
    Public Property ScheduleDate As Date?

    ''' <summary>
    ''' Year has no editor; it is filled only from the target or from ScheduleDate in
    ''' SaveScheduleDate.
    ''' </summary>
    Public Property Year As Integer?

    <Editors.Modifiers.Order(3)>
    <Editors.Modifiers.Ignore("RequireMonth", False)>
    <Editors.Modifiers.MapErrorCodes(10)>
    <ListEditor("months")>
    Public Property Month() As Integer?

    <Editors.Modifiers.Order(4)>
    <Editors.Modifiers.Ignore("RequireDay", False)>
    <Editors.Modifiers.MapErrorCodes(11)>
    <IntegerEditor()>
    Public Property Day() As Integer?

    <Editors.Modifiers.Order(5)>
    <Editors.Modifiers.Ignore("RequireDays", False)>
    <Editors.Modifiers.MapErrorCodes(14)>
    <WeekdayEditor()>
    Public Property Days() As Weekdays?

    ''' <summary>
    ''' Display form of Hour and Minute. Save never parses this string, and the TimeEditor names the
    ''' two properties that Save writes to the target.
    ''' </summary>
    <Editors.Modifiers.Order(6)>
    <Editors.Modifiers.Ignore("RequireTime", False)>
    <Editors.Modifiers.MapErrorCodes({12, 13})>
    <TimeEditor("Hour", "Minute")>
    Public Property ScheduleTime() As String

    Public Property Hour() As Integer?

    <Editors.Modifiers.Order(7)>
    <Editors.Modifiers.Ignore("RequireMinutes", False)>
    <Editors.Modifiers.MapErrorCodes(13)>
    <IntegerEditor()>
    Public Property Minute() As Integer

    ''' <summary>
    ''' One predicate, RequireExpression, feeds both the Required and the Ignore modifier, with
    ''' opposite flags.
    ''' </summary>
    <Editors.Modifiers.Order(8)>
    <Editors.Modifiers.Required("RequireExpression", True)>
    <Editors.Modifiers.Ignore("RequireExpression", False)>
    <Editors.Modifiers.MapErrorCodes(16)>
    <ScheduleEditor("Expressions")>
    Public Property Expression() As String

    Public Property Expressions() As List(Of Object)

    <Editors.Modifiers.Order(9)>
    <Editors.Modifiers.Ignore("RequirePaused", False)>
    <BooleanEditor()>
    Public Property Paused() As Boolean

    <Editors.Modifiers.Order(1)>
    <DateEditor("Now")>
    <Editors.Modifiers.Ignore("RequireRange", False)>
    <Editors.Modifiers.MapErrorCodes(7)>
    Public Property StartsOn() As Date?

    <Editors.Modifiers.Order(2)>
    <Editors.Modifiers.Ignore("RequireRange", False)>
    <DateEditor("Never")>
    <Editors.Modifiers.MapErrorCodes(8)>
    Public Property EndsOn() As Date?


    Public Overrides Sub Load()
        With Target.Schedule
            Day = .Day
            Days = .Days
            EndsOn = .EndAt
            Expression = .Expression
            Hour = .Hour
            Minute = .Minute
            Month = .Month
            Paused = .Paused
            Recurrence = .Recurrence
            StartsOn = .StartAt
            Year = .Year
            ' Order matters here. Hour and Minute must already be set before GetScheduleTime reads
            ' them, and Recurrence must be assigned before GetScheduleDate runs, because that call
            ' tests RequireDate against this property.
            ScheduleTime = GetScheduleTime()
            ScheduleDate = GetScheduleDate()
        End With

        LoadCustomSchedules()
    End Sub

    Public Overrides Sub Save()
        ' SaveScheduleDate runs first so that, under Once, the picked date has already replaced
        ' Day, Month and Year when they are copied to the target.
        SaveScheduleDate()
        With Target.Schedule
            .Day = Day
            .Days = Days
            .EndAt = EndsOn
            .Expression = Expression
            .Hour = Hour
            .Minute = Minute
            .Month = Month
            .Paused = Paused
            .Recurrence = Recurrence
            .StartAt = StartsOn
            .Year = Year
        End With
    End Sub

    ''' <summary>
    ''' Named by the Ignore modifier on ScheduleDate and called from both GetScheduleDate and
    ''' SaveScheduleDate.
    ''' </summary>
    Public Function RequireDate() As Boolean
        Return Recurrence = Recurrence.Once
    End Function

    Public Function RequireTime() As Boolean
        Return Recurrence = Recurrence.Once OrElse Recurrence = Recurrence.Daily OrElse Recurrence = Recurrence.Weekly OrElse Recurrence = Recurrence.Monthly OrElse Recurrence = Recurrence.Yearly
    End Function

    Public Function RequireMinutes() As Boolean
        Return Recurrence = Recurrence.Hourly
    End Function

    Public Function RequireHour() As Boolean
        Return False
    End Function

    Public Function RequireYear() As Boolean
        Return False
    End Function

    Public Function RequireMonth() As Boolean
        Return Recurrence = Recurrence.Yearly
    End Function

    Public Function RequireDay() As Boolean
        Return Recurrence = Recurrence.Monthly OrElse Recurrence = Recurrence.Yearly
    End Function

    Public Function RequireDays() As Boolean
        Return Recurrence = Recurrence.Weekly
    End Function

    Public Function RequireExpression() As Boolean
        Return Recurrence = Recurrence.Custom
    End Function

    Public Function RequirePaused() As Boolean
        Return Recurrence <> Recurrence.OnDemand
    End Function

    ''' <summary>
    ''' Excludes OnDemand and also whichever Recurrence has the underlying value 0.
    ''' </summary>
    Public Function RequireRange() As Boolean
        Return Recurrence <> Recurrence.OnDemand AndAlso CType(Recurrence, Integer) <> 0
    End Function

    ''' <summary>
    ''' The keys "recurrence" and "months" must match the strings in the ListEditor attributes on
    ''' Recurrence and Month.
    ''' </summary>
    Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
        MyBase.SetInitializationData(data)
        data.Add("recurrence", GetRecurrenceTypes())
        data.Add("months", GetMonths())
    End Sub

    Private Function GetRecurrenceTypes() As EditorList
        Dim result As New EditorList

        result.Add(New EditorListItem("Once", CType(Recurrence.Once, Integer)))
        result.Add(New EditorListItem("Hourly", CType(Recurrence.Hourly, Integer)))
        result.Add(New EditorListItem("Daily", CType(Recurrence.Daily, Integer)))
        result.Add(New EditorListItem("Weekly", CType(Recurrence.Weekly, Integer)))
        result.Add(New EditorListItem("Monthly", CType(Recurrence.Monthly, Integer)))
        result.Add(New EditorListItem("Yearly", CType(Recurrence.Yearly, Integer)))
        result.Add(New EditorListItem("Custom", CType(Recurrence.Custom, Integer)))
        result.Add(New EditorListItem("On Demand", CType(Recurrence.OnDemand, Integer)))

        Return result
    End Function

    ''' <summary>
    ''' Values 1 to 12 match Date.Month, which SaveScheduleDate stores into Month, so this list and
    ''' the date picker agree.
    ''' </summary>
    Private Function GetMonths() As EditorList
        Dim result As New EditorList

        result.Add(New EditorListItem("January", CType(1, Integer)))
        result.Add(New EditorListItem("February", CType(2, Integer)))
        result.Add(New EditorListItem("March", CType(3, Integer)))
        result.Add(New EditorListItem("April", CType(4, Integer)))
        result.Add(New EditorListItem("May", CType(5, Integer)))
        result.Add(New EditorListItem("June", CType(6, Integer)))
        result.Add(New EditorListItem("July", CType(7, Integer)))
        result.Add(New EditorListItem("August", CType(8, Integer)))
        result.Add(New EditorListItem("September", CType(9, Integer)))
        result.Add(New EditorListItem("October", CType(10, Integer)))
        result.Add(New EditorListItem("November", CType(11, Integer)))
        result.Add(New EditorListItem("December", CType(12, Integer)))

        Return result
    End Function

    ''' <summary>
    ''' Substitutes 0 for a missing Hour and writes it back, so Save later stores 0 rather than
    ''' Nothing. For example, Hour 14 with Minute 5 gives "2:05 PM", and a missing Hour with Minute
    ''' 30 gives "12:30 AM". An Hour above 23 or a Minute above 59 throws
    ''' ArgumentOutOfRangeException from the Date constructor.
    ''' </summary>
    Private Function GetScheduleTime() As String
        Dim hr As Integer = If(Hour IsNot Nothing, Hour.Value, 0)
        Hour = hr
        Dim time = New Date(2000, 1, 1, hr, Minute, 0)

        Return time.ToString("h:mm tt", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function GetScheduleDate() As Date?
        Dim scheduleDay As Integer? = Target.Schedule.Day
        Dim scheduleMonth As Integer? = Target.Schedule.Month
        Dim scheduleYear As Integer? = Target.Schedule.Year

        ' If any part is Nothing, or the recurrence is not Once, the result is no date. Other
        ' recurrences may keep an old Year beside a new Day and Month. An impossible combination,
        ' such as Day 31 with Month 2, throws ArgumentOutOfRangeException.
        If Not RequireDate() OrElse scheduleDay Is Nothing OrElse scheduleMonth Is Nothing OrElse scheduleYear Is Nothing Then Return Nothing Else Return New Date(scheduleYear.Value, scheduleMonth.Value, scheduleDay.Value)
    End Function

    ''' <summary>
    ''' Only under Once does the date picker own Day, Month and Year: all three are cleared and then
    ''' refilled from ScheduleDate, so an empty picker saves all three as Nothing. For other
    ''' recurrences they keep whatever their own editors or Load left.
    ''' </summary>
    Private Sub SaveScheduleDate()
        If RequireDate() Then
            Day = Nothing
            Month = Nothing
            Year = Nothing
            If ScheduleDate IsNot Nothing Then
                Day = ScheduleDate.Value.Day
                Month = ScheduleDate.Value.Month
                Year = ScheduleDate.Value.Year
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the list built in the constructor with a fresh list holding every item the service
    ''' returns, added one at a time.
    ''' </summary>
    Private Sub LoadCustomSchedules()
        Dim result = _jobSettingsService.LoadExpressions()

        Me.Expressions = New List(Of Object)
        result.Data.ForEach(Sub(item) Me.Expressions.Add(item))
    End Sub

End Class

End Namespace
