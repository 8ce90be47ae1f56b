Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace Extensions

    Public Module StringExtensions

        ''' <summary>
        ''' Returns the value trimmed, or Nothing where it is Nothing, empty or only white space.
        ''' </summary>
        <Extension()>
        Public Function TrimOrNull(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return Nothing
            Return value.Trim()
        End Function

        ''' <summary>
        ''' Splits the value at any of the separators and returns the parts trimmed, leaving out
        ''' the empty ones. Nothing gives no parts.
        ''' </summary>
        <Extension()>
        Public Function Splitter(value As String, ParamArray separators As Char()) As IEnumerable(Of String)
            If value Is Nothing Then Return Enumerable.Empty(Of String)()
            Return value.Split(separators).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToList()
        End Function

        ''' <summary>
        ''' The same, splitting at any of the separator strings (such as the line breaks).
        ''' </summary>
        <Extension()>
        Public Function Splitter(value As String, separators As String()) As IEnumerable(Of String)
            If value Is Nothing Then Return Enumerable.Empty(Of String)()
            Return value.Split(separators, StringSplitOptions.None).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToList()
        End Function

        Private ReadOnly Markup As New Regex("<[A-Za-z/!?]", RegexOptions.Compiled)

        ''' <summary>
        ''' Whether the value holds markup: a tag, a closing tag, a comment or a declaration.
        ''' </summary>
        <Extension()>
        Public Function ContainsMarkup(value As String) As Boolean
            Return value IsNot Nothing AndAlso Markup.IsMatch(value)
        End Function

        ''' <summary>
        ''' Whether any of the values holds markup.
        ''' </summary>
        <Extension()>
        Public Function ContainsMarkup(values As IEnumerable(Of String)) As Boolean
            Return values IsNot Nothing AndAlso values.Any(Function(v) ContainsMarkup(v))
        End Function

        ''' <summary>
        ''' The enum value named by the text (names may be joined by commas for flags).
        ''' </summary>
        <Extension()>
        Public Function ToEnum(Of T As Structure)(value As String, Optional ignoreCase As Boolean = False) As T
            Return DirectCast([Enum].Parse(GetType(T), value, ignoreCase), T)
        End Function

    End Module

End Namespace
