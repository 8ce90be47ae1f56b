' Defines rule terms that pull parts out of a date, measure the gap between two dates, or supply
' the current moment and tick constants. Each term class has a nested Factory that ties a keyword
' and sub-term bounds to it. The term's constructor is private, so its Factory's Create is the
' only way to build it. The component and difference terms evaluate their date sub-terms through
' GetDate on every call, and they yield Nothing as soon as an input date is Nothing. Options such
' as "date-only" and "utc" are read once from the node at construction and stay fixed, while Now
' and Today read the clock anew on each evaluation.
Imports Sydatra.Rules.Internals

Namespace Library

    ''' <summary>
    ''' Whole days from the second date sub-term to the first (first minus second), rounded toward
    ''' negative infinity.
    ''' </summary>
    Friend NotInheritable Class DiffDays
        Inherits IntegerTerm

        ''' <summary>
        ''' Taken from the "date-only" attribute, True by default; when set, both times of day are
        ''' dropped before subtracting, so the result counts calendar-day boundaries rather than
        ''' elapsed 24-hour spans.
        ''' </summary>
        Private ReadOnly DateOnly As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.DateOnly = node.GetBoolean("date-only", True)
        End Sub

        ''' <summary>
        ''' Sub-term 0 is evaluated before sub-term 1; if the first date is Nothing, the second is
        ''' never evaluated.
        ''' </summary>
        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value1 = Me.Node.SubTerms(0).GetDate(ctx)
            If Not value1.HasValue Then
                Return Nothing
            End If

            Dim Value2 = Me.Node.SubTerms(1).GetDate(ctx)
            If Not Value2.HasValue Then
                Return Nothing
            End If

            Dim diff As TimeSpan
            ' Example: 01:00 on one day minus 23:00 on the day before gives exactly 1 day in
            ' date-only mode, but in full mode the gap is 2 hours, about 0.083 days, which floors
            ' to 0.
            If Me.DateOnly Then
                ' compute date difference
                diff = value1.Value.Date.Subtract(Value2.Value.Date)
            Else
                ' compute datetime difference
                diff = value1.Value.Subtract(Value2.Value)
            End If

            ' Math.Floor rather than truncation matters for negative spans: a first date 2 hours
            ' before the second gives -0.083 days, which becomes -1, not 0.
            Return CInt(Math.Floor(diff.TotalDays))
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' The bounds 2, 2 match the two sub-terms that GetIntegerValue indexes.
                MyBase.New("diff-days", 2, 2)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DiffDays(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Elapsed hours from the second date sub-term to the first; unlike DiffDays there is no
    ''' date-only option, so the full time of day always counts.
    ''' </summary>
    Friend NotInheritable Class DiffHours
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value1 = Me.Node.SubTerms(0).GetDate(ctx)
            If Not value1.HasValue Then
                Return Nothing
            End If

            Dim Value2 = Me.Node.SubTerms(1).GetDate(ctx)
            If Not Value2.HasValue Then
                Return Nothing
            End If

            ' compute datetime difference
            Dim diff As TimeSpan = value1.Value.Subtract(Value2.Value)

            ' Flooring example: a 90-minute gap gives 1.5 hours and so 1, while -90 minutes gives
            ' -1.5 and so -2.
            Return CInt(Math.Floor(diff.TotalHours))
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("diff-hours", 2, 2)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DiffHours(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Hour of day, 0 to 23, of the single date sub-term, or Nothing when that date is Nothing.
    ''' </summary>
    Friend NotInheritable Class Hour
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value = Me.Node.SubTerms(0).GetDate(ctx)
            If value.HasValue Then
                Return value.Value.Hour
            End If

            Return Nothing
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' One sub-term, the date whose hour is read.
                MyBase.New("hour", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Hour(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Minute component, 0 to 59, of the date sub-term; seconds are ignored, so 10:59:59 yields 59.
    ''' </summary>
    Friend NotInheritable Class Minute
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value = Me.Node.SubTerms(0).GetDate(ctx)
            If value.HasValue Then
                Return value.Value.Minute
            End If

            Return Nothing
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("minute", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Minute(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Calendar quarter, 1 to 4, of the date sub-term.
    ''' </summary>
    Friend NotInheritable Class Quarter
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value = Me.Node.SubTerms(0).GetDate(ctx)
            If value.HasValue Then
                ' Integer division groups months in threes: 1 to 3 give 1, 4 to 6 give 2, 7 to 9
                ' give 3, 10 to 12 give 4; May gives (5 + 2) \ 3 = 7 \ 3 = 2.
                Return (value.Value.Month + 2) \ 3
            End If

            Return Nothing
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("quarter", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Quarter(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Month number, 1 to 12, of the date sub-term.
    ''' </summary>
    Friend NotInheritable Class Month
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value = Me.Node.SubTerms(0).GetDate(ctx)
            If value.HasValue Then
                Return value.Value.Month
            End If

            Return Nothing
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("month", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Month(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' The current moment, read from the clock on each evaluation, so two uses within one rule run
    ''' may differ slightly.
    ''' </summary>
    Friend NotInheritable Class Now
        Inherits DateTerm

        ''' <summary>
        ''' Taken from the "utc" attribute, False by default: True yields DateTime.UtcNow, False
        ''' yields local time from DateTime.Now.
        ''' </summary>
        Private ReadOnly UTC As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.UTC = node.GetBoolean("utc", False)
        End Sub

        Protected Overrides Function GetDateValue(ctx As Context) As Date?
            Return If(Me.UTC, DateTime.UtcNow, DateTime.Now)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Zero bounds: no sub-terms, only the optional "utc" attribute.
                MyBase.New("now", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Now(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Seconds component, 0 to 59, of the date sub-term; fractions of a second are dropped.
    ''' </summary>
    Friend NotInheritable Class [Second]
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value = Me.Node.SubTerms(0).GetDate(ctx)
            If value.HasValue Then
                Return value.Value.Second
            End If

            Return Nothing
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("second", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New [Second](node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Constant term with no sub-terms; it is a LongTerm because the value is far beyond Integer
    ''' range.
    ''' </summary>
    Friend NotInheritable Class TicksPerDay
        Inherits LongTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetLongValue(ctx As Context) As Long?
            ' 24 h × 3,600 s × 10,000,000 ticks per second = 864,000,000,000.
            Return TimeSpan.TicksPerDay
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ticks-per-day", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New TicksPerDay(node)
            End Function
        End Class

    End Class

    Friend NotInheritable Class TicksPerHour
        Inherits LongTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' 3,600 s × 10,000,000 ticks per second = 36,000,000,000, which is also too large for an
        ''' Integer.
        ''' </summary>
        Protected Overrides Function GetLongValue(ctx As Context) As Long?
            Return TimeSpan.TicksPerHour
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ticks-per-hour", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New TicksPerHour(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Midnight at the start of the current day, with the clock read anew on each evaluation.
    ''' </summary>
    Friend NotInheritable Class Today
        Inherits DateTerm

        Private ReadOnly UTC As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.UTC = node.GetBoolean("utc", False)
        End Sub

        Protected Overrides Function GetDateValue(ctx As Context) As Date?
            ' With "utc" set, the day is the UTC date, which near midnight can be one day off from
            ' the local date that DateTime.Today gives.
            Return If(Me.UTC, DateTime.UtcNow.Date, DateTime.Today)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("today", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Today(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Year component of the date sub-term, or Nothing when that date is Nothing.
    ''' </summary>
    Friend NotInheritable Class Year
        Inherits IntegerTerm

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim value = Me.Node.SubTerms(0).GetDate(ctx)
            If value.HasValue Then
                Return value.Value.Year
            End If

            Return Nothing
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("year", 1, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New Year(node)
            End Function
        End Class

    End Class

End Namespace
