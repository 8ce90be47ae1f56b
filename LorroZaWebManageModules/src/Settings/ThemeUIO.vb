' Holds the editable theme in two parts, general UI colours and login-screen appearance. The
' constructor creates both parts so that callers can set their properties without null checks.
Namespace Settings

  Public NotInheritable Class ThemeUIO

    Public Sub New()
      Me.Ui = New UIThemeUIO
      Me.Login = New LoginThemeUIO

    End Sub

#Region "Properties"

    Public Property Ui As UIThemeUIO

    Public Property Login As LoginThemeUIO

#End Region

    Public NotInheritable Class UIThemeUIO

      Public Property BackgroundColor As String

      Public Property TextColor As String

    End Class

    Public NotInheritable Class LoginThemeUIO

      Public Property BackgroundColor As String

      Public Property BackgroundImage As String

      Public Property TextColor As String

    End Class

  End Class

End Namespace
