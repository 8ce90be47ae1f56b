Imports System.Runtime.CompilerServices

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

    End Module

End Namespace
