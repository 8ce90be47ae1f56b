' Holds tag names in a case-insensitive hash set and converts between that set and text. Join and
' ToString sort names ignoring case. Format wraps the joined names in pipes for storage, and Parse
' splits piped text back into a set.
Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals

Namespace Tags

    Public NotInheritable Class TagSet
        Inherits HashSet(Of String)

        Public Sub New()
            ' The comparer ignores case, so "Urgent" and "urgent" are one tag, and the first one
            ' added keeps its spelling.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub New(tags As IEnumerable(Of String))
            MyBase.New(tags, StringComparer.OrdinalIgnoreCase)
        End Sub

#Region " Public Methods "

        Public Sub Clear(pattern As String)
            Dim wc As New Wildcard(pattern)
            ' Matches are collected into a separate list first, because removing from the set
            ' while enumerating it would throw.
            Dim list As New TagSet
            For Each item In Me
                If wc.IsMatch(item) Then list.Add(item)
            Next
            For Each item In list
                Me.Remove(item)
            Next
        End Sub

        Public Function Join(Optional sep As String = ",") As String
            Return String.Join(GetSeparator(sep), Sorted)
        End Function

        Public Function Sorted() As IEnumerable(Of String)
            Return From item In Me
                   Order By item.ToLower
                   Select item
        End Function

        Friend Shared Function Format(tags As TagSet) As String
            If tags Is Nothing Then Return Nothing
            ' A null or empty set formats to Nothing rather than an empty string.
            If tags.Count = 0 Then Return Nothing
            ' For example, {"b", "A"} becomes "|A|b|"; the outer pipes mean each name is enclosed
            ' by a pipe on both sides.
            Return "|" & tags.Join("|") & "|"
        End Function

        ''' <summary>
        ''' Parses a delimited string of tags, ignoring case, duplicates, and uniqueness.
        ''' </summary>
        ''' <param name="dsv">A delimited string of tags.</param>
        ''' <returns>A new TagSet.</returns>
        Public Shared Function Parse(dsv As String) As TagSet
            Dim tags As New TagSet
            If String.IsNullOrWhiteSpace(dsv) Then Return tags
            For Each item In dsv.Splitter("|"c)
                ' Adding to the case-insensitive set drops duplicates that differ only in case.
                tags.Add(item)
            Next
            Return tags
        End Function

        Public Overrides Function ToString() As String
            Return Me.Join(",")
        End Function

        Private Shared Function GetSeparator(sep As String) As String
            If sep?.Length > 0 Then
                If sep(0) = "\"c Then
                    ' The escape check ignores case, so "\n" or "\N" gives a CR-LF line break and
                    ' "\t" or "\T" a tab. Any other separator, including Nothing, is returned
                    ' unchanged.
                    Select Case sep.ToLower
                        Case "\n" : Return ControlChars.CrLf
                        Case "\t" : Return ControlChars.Tab
                    End Select
                End If
            End If
            Return sep
        End Function

#End Region

    End Class

End Namespace
