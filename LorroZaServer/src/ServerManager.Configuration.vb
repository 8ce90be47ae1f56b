' Holds the paths and the user-name function that ServerManager.Init hands to the application, the
' assembly loader and the current-user setup.
Partial Public NotInheritable Class ServerManager
#Region " Configuration "

    Public NotInheritable Class Configuration
        Public Property AppPath As String
        Public Property BinPath As String
        Public Property VirtualPath As String
        Public Property UserNameFunc As Func(Of String)
    End Class

#End Region

End Class
