''' <summary>
''' Converts a nullable Date to its default ToString text, or to an empty string when it has no
''' value.
''' </summary>
Public Class DateUtil
    Public Shared Function DateToString(value As Date?) As String
        Dim dateString As String = String.Empty

        If value.HasValue Then
            dateString = value.ToString
        End If

        Return dateString
    End Function

End Class
