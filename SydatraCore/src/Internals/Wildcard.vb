' Turns a wildcard into a regular expression, case-insensitive by default, where * matches any run
' of characters and ? matches exactly one.
Imports System.Text.RegularExpressions

Namespace Internals

Public NotInheritable Class Wildcard : Inherits Regex

    Public Sub New(pattern As String)
        MyBase.New(ToRegex(pattern), RegexOptions.IgnoreCase)
    End Sub

    Public Sub New(pattern As String, options As RegexOptions)
        MyBase.New(ToRegex(pattern), options)
    End Sub

    Private Shared Function ToRegex(pattern As String) As String
        If String.IsNullOrWhiteSpace(pattern) Then
            Return ".*"
        End If
        ' For example, "*.dll" becomes ".*\.dll"; the result is unanchored, so it matches anywhere
        ' in the input.
        Return Regex.Escape(pattern.Trim()).Replace("\*", ".*").Replace("\?", ".")
    End Function

End Class

End Namespace
