Namespace Views
    ''' <summary>
    ''' A personal view as the view dialog edits it; mapped to and from PersonalViewDTO by name.
    ''' </summary>
    Public Class PersonalViewUIO
        Public Property ViewID As Integer
        Public Property ViewStateID As String
        Public Property Type As String
        Public Property Category As String
        Public Property Name As String
        Public Property Description As String
        Public Property IsOwner As Boolean
        Public Property IsPublic As Boolean
    End Class
End Namespace
