Namespace Views
    ''' <summary>
    ''' Only holds two strings, with no checks or defaults, so both start as Nothing.
    ''' </summary>
    Public Class ViewPageUIO
        Public Property Type As String
        Public Property ViewStateId As String
    End Class
End Namespace
