' Holds theme settings in two nested sections, one for the general UI and one for the login
' screen, with colors and the image kept as plain strings.
Namespace Framework

    Public NotInheritable Class ThemeUIO

        ''' <summary>
        ''' Creates both sections at once, so Ui and Login are not Nothing after construction and
        ''' callers can set nested values directly.
        ''' </summary>
        Public Sub New()
            Ui = New UIThemeUIO
            Login = New LoginThemeUIO
        End Sub

        Public Property Ui() As UIThemeUIO
        Public Property Login() As LoginThemeUIO

        Public NotInheritable Class LoginThemeUIO
            Public Property BackgroundColor() As String
            Public Property BackgroundImage() As String
            Public Property TextColor() As String
        End Class

        Public NotInheritable Class UIThemeUIO
            Public Property BackgroundColor() As String
            Public Property TextColor() As String
        End Class
    End Class

End Namespace
