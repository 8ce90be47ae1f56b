Namespace Explorer
    ''' <summary>
    ''' Why a node's content could not be shown; mapped from ContentErrorDTO by name.
    ''' </summary>
    Public NotInheritable Class ContentErrorUIO
        Public Property Code As Integer
        Public Property Message As String
    End Class
End Namespace
