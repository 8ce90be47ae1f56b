Imports System.Text
Imports Sydatra.Core.Extensions

Namespace Themes

    ''' <summary>
    ''' Represents a collection of color IDs and corresponding values.
    ''' </summary>
    ''' 
    Public NotInheritable Class ThemeColorValues : Inherits Dictionary(Of String, String)

        ''' <summary>
        ''' Initializes a new instance of <see cref="ThemeColorValues"/> with
        ''' ordinal insensitive comparer for color IDs
        ''' </summary>
        ''' 
        Public Sub New()
            ' Keys ignore case, so "Accent" and "accent" are one color. Parsing "a:1;A:2" leaves
            ' one entry holding "2".
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub


        ''' <summary>
        ''' Clears the dictionary and assigns an exact copy from a source
        ''' </summary>
        ''' <param name="src">The source</param>
        ''' 
        Friend Sub Copy(src As ThemeColorValues)
            ' Clearing first means keys missing from src do not survive the copy.
            Me.Clear()
            For Each item As KeyValuePair(Of String, String) In src
                Me(item.Key) = item.Value
            Next
        End Sub


        ''' <summary>
        ''' Gets the value of a specified color returning the default 
        ''' supplied if the value can not be found or is otherwise empty
        ''' </summary>
        ''' <param name="colorID">The color ID</param>
        ''' <param name="def">The default value</param>
        ''' <returns>The value</returns>
        ''' 
        Public Function GetValue(colorID As String, def As String) As String
            Dim val As String = Nothing
            ' A stored value that is blank or whitespace counts as missing, so " " returns def.
            If Not Me.TryGetValue(colorID, val) OrElse String.IsNullOrWhiteSpace(val) Then
                Return def
            End If
            Return val
        End Function


        ''' <summary>
        ''' Formats a <see cref="ThemeColorValues"/> object as a dictionary string. 
        ''' </summary>
        ''' <param name="obj">The <see cref="ThemeColorValues"/> object</param>
        ''' <returns>The string, or null if the object is null or empty</returns>
        ''' 
        Public Shared Function Format(obj As ThemeColorValues) As String
            ' Null and empty both give Nothing. Parse turns Nothing back into an empty set, so the
            ' round trip holds.
            If obj Is Nothing Then Return Nothing
            If obj.Count = 0 Then Return Nothing

            Dim sb As New StringBuilder()
            ' Sorting by key makes the text independent of insertion order. For example, {b:2,
            ' a:1} gives "a:1;b:2;".
            For Each item As KeyValuePair(Of String, String) In (From p In obj Order By p.Key)
                ' There is no escaping. Keys must not contain ':' or ';', and values must not
                ' contain ';', or Parse will split them differently.
                sb.Append(item.Key)
                sb.Append(":"c)
                sb.Append(item.Value)
                sb.Append(";"c)
            Next
            Return sb.ToString()
        End Function


        ''' <summary>
        ''' Parses a string to a <see cref="ThemeColorValues"/> object.
        ''' </summary>
        ''' <param name="dsv">The value to parse</param>
        ''' <returns>The <see cref="ThemeColorValues"/> object, never Nothing</returns>
        ''' 
        Public Shared Function Parse(dsv As String) As ThemeColorValues
            Dim colors As New ThemeColorValues()
            If String.IsNullOrWhiteSpace(dsv) Then Return colors

            For Each item As String In dsv.Splitter(";"c)
                Dim icolon As Integer = item.IndexOf(":"c)
                ' A value of 0 or -1 skips items with no colon or an empty key, such as ":x". Only
                ' the first colon splits, so a value may contain ':'.
                If icolon > 0 Then
                    Dim key As String = item.Substring(0, icolon).Trim()
                    If Not String.IsNullOrWhiteSpace(key) Then
                        colors.Item(key) = item.Substring(icolon + 1).Trim()
                    End If
                End If
            Next
            Return colors
        End Function


        ''' <summary>
        ''' Parses CSS data to extract theme color values.
        ''' </summary>
        ''' <param name="lines">The collection of data to parse</param>
        ''' <returns>The values, never Nothing</returns>
        ''' 
        Public Shared Function Parse(lines As IEnumerable(Of String)) As ThemeColorValues
            Dim colors As New ThemeColorValues()
            For Each line In lines
                line = line.Trim()
                ' A declaration without a trailing ';' is ignored, for example the last one in a
                ' block written without it.
                If Not String.IsNullOrWhiteSpace(line) _
                AndAlso line.StartsWith("--") AndAlso line.EndsWith(";") Then
                    ' Format: --{name}: {value};
                    ' Excludes the -- at the start, the ; at the end and the spaces
                    ' around the colon. Eg '--foo : #123333;' -> 'foo:#123333'
                    line = line.Substring(2, line.Length - 3)
                    Dim icolon As Integer = line.IndexOf(":")
                    If icolon > 0 Then
                        Dim key As String = line.Substring(0, icolon).Trim()
                        Dim val As String = line.Substring(icolon + 1).Trim()
                        ' If a name appears twice, the later line wins.
                        colors(key) = ParseValue(val)
                    End If
                End If
            Next
            Return colors
        End Function


        Private Shared Function ParseValue(val As String) As String
            ' Empty, "inherit" and "notset" keep the key but store Nothing, so GetValue falls back
            ' to its default for them.
            If String.IsNullOrWhiteSpace(val) Then Return Nothing
            If String.Equals(val, "inherit", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If String.Equals(val, "notset", StringComparison.OrdinalIgnoreCase) Then Return Nothing

            If val.StartsWith("#") Then
                ' Uppercasing makes equal hex colors compare and format the same way. Only 3-digit
                ' shorthand is expanded, so '#a1f' becomes '#AA11FF', while '#a1f8' stays '#A1F8'.
                val = val.ToUpper()
                If val.Length = 4 Then
                    ' '#345' -> '#334455'
                    val = $"#{val(1)}{val(1)}{val(2)}{val(2)}{val(3)}{val(3)}"
                End If
            End If

            Return val
        End Function

    End Class

End Namespace
