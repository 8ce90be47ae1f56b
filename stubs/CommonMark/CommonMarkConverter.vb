' Stand-in for CommonMark.NET's CommonMarkConverter, which no served package holds: Markdown text to
' HTML, with Markdig (a CommonMark processor) doing the work.
Public NotInheritable Class CommonMarkConverter

    Private Sub New()
    End Sub

    Public Shared Function Convert(source As String) As String
        Return Markdig.Markdown.ToHtml(If(source, String.Empty))
    End Function

End Class
