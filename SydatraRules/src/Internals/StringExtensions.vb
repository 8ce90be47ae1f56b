' Provides string helpers for parsing integers and enum names and for splitting text into trimmed
' fields. Integer parsing accepts signs, padding and group separators from the current culture.
' Enum parsing ignores case and spaces. SplitEx turns short escape codes into sets of delimiters.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Internals

    ''' <summary>
    ''' Provides extension methods for <see cref="String" /> values
    ''' </summary>
    Public Module StringExtensions

        ''' <summary>
        ''' Allows a sign, surrounding whitespace and group separators, but no decimal point or
        ''' exponent; with a comma as group separator, " -1,234 " parses to -1234, while "1.5"
        ''' fails.
        ''' </summary>
        Private Const INT_STYLE As NumberStyles =
            NumberStyles.AllowLeadingSign _
            Or NumberStyles.AllowLeadingWhite _
            Or NumberStyles.AllowTrailingWhite _
            Or NumberStyles.AllowThousands

        <Extension>
        Public Function RemoveWhitespace(ByVal str As String) As String
            Return New String(str.Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
        End Function

        <Extension>
        Public Function TryParse(ByVal str As String, ByRef val As Integer) As Boolean
            ' Passing Nothing as the format provider makes the current culture's separators apply.
            Return Integer.TryParse(str, INT_STYLE, Nothing, val)
        End Function

        <Extension>
        Public Function TryParse(ByVal str As String, ByRef val As Long) As Boolean
            Return Long.TryParse(str, INT_STYLE, Nothing, val)
        End Function

        <Extension>
        Public Function TryParse(Of TEnum As Structure)(ByVal str As String, ByRef result As TEnum) As Boolean
            If Not GetType(TEnum).IsEnum Then
                Throw New NotSupportedException("TEnum must be an enum.")
            End If
            ' All whitespace is removed and case is ignored, so "read only" matches a member named
            ' ReadOnly; Enum.TryParse also accepts numeric strings.
            Return [Enum].TryParse(RemoveWhitespace(str), True, result)
        End Function

        Private Function GetDelimiters(ByVal sep As String) As String()
            If sep Is Nothing Then Return Nothing
            ' These escape codes ignore case: "\n" splits on any line ending, "\t" on tabs, and
            ' "\s" returns Nothing, which String.Split treats as splitting on whitespace; any
            ' other text, including other backslash strings, is used as a literal separator.
            If sep.Length > 0 AndAlso sep(0) = "\"c Then
                Select Case sep.ToLower
                    Case "\n"
                        ' vbCrLf comes first so that a CR LF pair is matched as one delimiter
                        ' rather than two.
                        Return {vbCrLf, vbLf, vbCr}
                    Case "\t"
                        Return {vbTab}
                    Case "\s"
                        Return Nothing
                End Select
            End If
            Return {sep}
        End Function

        <Extension>
        Public Iterator Function SplitEx(ByVal str As String, ByVal sep As String) As IEnumerable(Of String)
            ' Empty and whitespace-only fields are dropped and the rest are trimmed; for example,
            ' "a, ,b " split on "," yields "a" and "b".
            Dim fields() As String = str.Split(GetDelimiters(sep), StringSplitOptions.RemoveEmptyEntries)
            For Each field As String In fields
                If Not String.IsNullOrWhiteSpace(field) Then
                    Yield field.Trim()
                End If
            Next
        End Function

    End Module
End Namespace
