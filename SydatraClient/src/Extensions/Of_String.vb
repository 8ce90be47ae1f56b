Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module Of_String

        ''' <summary>
        ''' The name as the browser client spells it: first letter in lower case ("FeatureID" gives
        ''' "featureID"). Nothing and "" are returned as they are.
        ''' </summary>
        <Extension()>
        Public Function CamelCase(value As String) As String
            If String.IsNullOrEmpty(value) Then Return value
            Return Char.ToLowerInvariant(value(0)) & value.Substring(1)
        End Function

        ''' <summary>
        ''' The text without its HTML tags, as plain text for a tooltip. Nothing is returned as it is.
        ''' </summary>
        <Extension()>
        Public Function RemoveHtml(value As String) As String
            If value Is Nothing Then Return Nothing
            Return Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(value, "<[^>]*>", String.Empty))
        End Function

    End Module

End Namespace
