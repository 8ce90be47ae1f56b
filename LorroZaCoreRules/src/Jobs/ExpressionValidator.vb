' Checks a six-field schedule expression (minute, hour, day of month, month, day of week, year)
' and returns it uppercased and single-spaced. Validate splits the text and hands each field to a
' small wrapper that fixes its bounds and allowed names. Each wrapper calls ValidateField, which
' breaks the field into comma elements, ranges, steps and special forms, and checks every number
' through Parse and TryParse. Only after all six fields pass does Quartz check the whole string,
' with a zero seconds field put in front.
Imports Sydatra.Core.Extensions
Imports Quartz

Namespace Jobs

  ''' <summary>
  ''' Holds no state apart from the two read-only name lists. Validate is the only public entry and
  ''' throws FormatException on the first field that fails.
  ''' </summary>
  Public NotInheritable Class ExpressionValidator

#Region " Methods "

    '''<summary>Validates a cron expression.</summary>
    Public Shared Function Validate(expression As String) As String
      'Check if anything entered...
      If String.IsNullOrWhiteSpace(expression) Then
        Throw New FormatException("Must contain six fields separated by spaces.")
      End If
      'Split into fields on whitespace...
      Dim parts = expression.ToUpper().Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
      'Check the correct number of fields entered...
      If parts.Length <> 6 Then
        ' The split drops leading, trailing and repeated whitespace, so "*  * ? * MON *" counts as
        ' six fields. Five fields, or seven with seconds, are refused.
        Throw New FormatException("Must contain six fields separated by spaces.")
      End If
      'Minute...
      ValidateMinute(parts(0))
      'Hour...
      ValidateHour(parts(1))
      'Day of Month...
      ValidateDayOfMonth(parts(2))
      'Month...
      ValidateMonth(parts(3))
      'Day of Week...
      ValidateDayOfWeek(parts(4))
      'Year...
      ValidateYear(parts(5))
      'Remove exessive spaces...
      expression = String.Join(" ", parts)
      'Finally, use Quartz to validate...
      CronExpression.ValidateExpression(String.Format("0 {0}", expression))
      Return expression
    End Function 'Validate

#Region " Parsers "

    Private Shared Sub ValidateMinute(field As String)
      ValidateField(field, "Minute", 0, 59)
    End Sub 'ValidateMinute

    Private Shared Sub ValidateHour(field As String)
      ValidateField(field, "Hour", 0, 23)
    End Sub 'ValidateHour

    Private Shared Sub ValidateDayOfMonth(field As String)
      ' Only day of month gets the L, LW and nW forms, and L as the start of a range.
      ValidateField(field, "Day of Month", 1, 31, Nothing, True)
    End Sub 'ValidateDayOfMonth

    Private Shared Sub ValidateMonth(field As String)
      ' Passing Months lets JAN to DEC stand for 1 to 12.
      ValidateField(field, "Month", 1, 12, Months)
    End Sub 'ValidateMonth

    Private Shared Sub ValidateDayOfWeek(field As String)
      ' Days maps SUN to SAT onto 1 to 7, which matches the bounds. Only this field accepts the
      ' trailing L and # forms.
      ValidateField(field, "Day of Week", 1, 7, Days, False, True)
    End Sub 'ValidateDayOfWeek

    Private Shared Sub ValidateYear(field As String)
      ' The upper year bound is recomputed from the current year on each call, while the lower
      ' bound stays 2020.
      ValidateField(field, "Year", 2020, DateTime.Now.Year + 100)
    End Sub 'ValidateYear

    ''' <summary>
    ''' Order matters because TryParse turns a name's list index into its value, so SUN is 1 and SAT
    ''' is 7.
    ''' </summary>
    Private Shared ReadOnly Days As New List(Of String) From {"SUN", "MON", "TUE", "WED", "THU", "FRI", "SAT"}
    Private Shared ReadOnly Months As New List(Of String) From {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"}

    ''' <summary>
    ''' Ranges are checked by their two ends, steps by their base and increment, and plain elements
    ''' by value. The two flags switch on the special forms each field allows, and an asterisk skips
    ''' parsing in the step and plain branches.
    ''' </summary>
    Private Shared Sub ValidateField(field As String, name As String, min As Integer, max As Integer, Optional values As List(Of String) = Nothing, Optional isDayOfMonth As Boolean = False, Optional isDayOfWeek As Boolean = False)
      'Parse each comma...
      For Each element In field.Splitter(","c)
        'Parse each hyphen...
        Dim i = element.IndexOf("-")
        ' Only a hyphen after the first character starts a range, so "-5" falls through and fails
        ' as a plain value below the minimum.
        If i > 0 Then
          Dim first = element.Substring(0, i)
          Dim last = element.Substring(i + 1)
          ' A step after a range, as in "MON-FRI/2", is cut off here, and its value is left to the
          ' Quartz check in Validate.
          If last.IndexOf("/") >= 0 Then last = last.Substring(0, last.IndexOf("/"))
          Dim firstInt As Integer
          ' A range starting at L, such as "L-3", gets 0 as its start, so any valid end passes the
          ' order check.
          If isDayOfMonth AndAlso String.Equals(first, "L") Then
            firstInt = 0
          Else
            firstInt = Parse(first, name, min, max, values)
          End If
          Dim lastInt = Parse(last, name, min, max, values)
          ' Wrapping ranges are refused: "FRI-MON" parses to 6 then 2 and throws.
          If firstInt > lastInt Then Throw New FormatException(String.Format("Invalid {0} range: {1}", name, element))
        Else
          'Parse each forward slash...
          i = element.IndexOf("/")
          If i > 0 Then
            Dim first = element.Substring(0, i)
            Dim second = element.Substring(i + 1)
            If Not String.Equals(first, "*") Then Parse(first, name, min, max, values)
            ' A trailing slash with nothing after it, as in "5/", is refused before any parse.
            If String.IsNullOrWhiteSpace(second) Then Throw New FormatException(String.Format("{0} increment not provided: {1}", name, element))
            ' The step uses the field's upper bound, a lower bound of at most 1, and no names, so
            ' a minute step of 60 fails.
            Parse(second, String.Format("{0} increment", name), Math.Min(min, 1), max, Nothing)
          Else
            'Subitems...
            If isDayOfMonth AndAlso (String.Equals(element, "?") OrElse String.Equals(element, "L") OrElse String.Equals(element, "LW")) Then
              ' These forms carry no number to check.
              Continue For
            ElseIf isDayOfMonth AndAlso element.EndsWith("W") Then
              ' For "15W" the W is stripped and 15 is checked against 1 to 31, with no names
              ' allowed.
              element = element.Substring(0, element.Length - 1)
              Parse(element, name, min, max, Nothing)
              Continue For
            ElseIf isDayOfWeek AndAlso (String.Equals(element, "?") OrElse String.Equals(element, "L")) Then
              Continue For
            ElseIf isDayOfWeek AndAlso element.EndsWith("L") Then
              ' For "5L" or "FRIL" the L is stripped and the rest is parsed with day names, so
              ' FRIL gives 6.
              element = element.Substring(0, element.Length - 1)
              Parse(element, name, min, max, values)
              Continue For
            ElseIf isDayOfWeek Then
              i = element.IndexOf("#")
              If i > 0 Then
                Dim first = element.Substring(0, i)
                Dim last = element.Substring(i + 1)
                Parse(first, name, min, max, values)
                ' For "6#3" the day 6 and the ordinal 3 are checked separately, and the ordinal
                ' must lie from 1 to 5.
                Parse(last, String.Format("{0} ordinal", name), 1, 5, Nothing)
                Continue For
              End If
            End If
            ' A day-of-week element without a # sign also lands here, so "MON" and "3" are checked
            ' as plain values.
            If Not String.Equals(element, "*") Then Parse(element, name, min, max, values)
          End If
        End If
      Next element 'For Each element
    End Sub 'ValidateField

    Private Shared Function Parse(str As String, name As String, min As Integer, max As Integer, values As List(Of String)) As Integer
      Dim result As Integer
      ' Text that is neither a listed name nor an integer, such as "XYZ" or "1.5", fails with the
      ' field name in the message.
      If Not TryParse(str, result, values) Then Throw New FormatException(String.Format("Invalid {0}: {1}", name, str))
      ' Both bounds are inclusive. Names are mapped to numbers before this check, so the message
      ' shows the number rather than the name.
      If result < min OrElse result > max Then Throw New FormatException(String.Format("{0} must be between {1} and {2}: {3}", name, min, max, result))
      Return result
    End Function 'Parse

    Private Shared Function TryParse(str As String, ByRef val As Integer, values As List(Of String)) As Boolean
      If values IsNot Nothing Then
        ' The lookup is case-sensitive, but Validate has already uppercased the input, so "jan"
        ' reads as "JAN".
        Dim idx = values.IndexOf(str)
        If idx >= 0 Then
          val = idx + 1
          Return True
        End If
      End If
      ' When the name lookup misses or no list is given, plain integers are accepted, so "1" and
      ' "JAN" mean the same in the month field.
      Return Integer.TryParse(str, val)
    End Function 'TryParse

#End Region

#End Region

  End Class 'ExpressionValidator

End Namespace
