Imports LorroZa.Services.Security

Namespace Authentication
    ''' <summary>Why a login was refused: the login service's error code and message.</summary>
    Public Class LoginError
        Public Enum Codes
            PasswordExpired = ILoginService.Error.PasswordChangeRequired
        End Enum

        Public Property Code As Integer
        Public Property Message As String
    End Class
End Namespace
