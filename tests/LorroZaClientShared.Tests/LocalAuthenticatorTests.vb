Imports LorroZa.Client.Shared.Authentication

''' <summary>
''' Local sign-in as the account page runs it (LocalAuthenticator.Login through LoginServiceClient to the login
''' service): refused with the service's code for an unknown user or a wrong password, and the account locked once the
''' failures pass the limit. The accepted sign-in writes the OWIN cookie of a real request and is covered by the web
''' application's tests.
''' </summary>
Public Class LocalAuthenticatorTests

    Public Sub New()
        Server.Init()
    End Sub

    Private Shared Function Login(name As String, password As String) As LoginResult
        Return New LocalAuthenticator().Login(New AuthenticatorCredentials With {.UserName = name, .Password = password})
    End Function

    <Fact>
    Public Sub WrongPasswordsAreRefusedUntilTheAccountLocks()
        Dim unknown = Login("nobody", "admin")
        Assert.False(unknown.Success)
        Assert.Equal(5, unknown.Error.Code)

        For i = 1 To 4
            Dim wrong = Login("admin", "wrong")
            Assert.False(wrong.Success)
            Assert.Equal(5, wrong.Error.Code)
        Next

        ' The right password now meets the lock (code 2), not the password change that the new administrator owes (6).
        Assert.Equal(2, Login("admin", "admin").Error.Code)
    End Sub

End Class
