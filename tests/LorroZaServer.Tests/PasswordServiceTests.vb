Imports Sydatra.Core.Security
Imports LorroZa.Services.Security
Imports PC = LorroZa.Core.Security

''' <summary>
''' Password changes through the password service's client, as the account page's password change posts them.
''' </summary>
Public Class PasswordServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Wrong old passwords count as failed sign-ins and lock the account as the sign-in does; the right one then changes
    ''' nothing and the account stays locked.
    ''' </summary>
    <Fact>
    Public Sub WrongOldPasswordsLockTheAccountAndTheLockHolds()
        Dim name = "pwd" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsUser("admin")
            Assert.False(New UserServiceClient().AddUser(New UserDTO With {.Name = name, .Email = name & "@example.test"}).HasError)
            Assert.False(New PasswordServiceClient().SetPassword(name, "Secret-Pass-1234").HasError)
        End Using

        Dim client As New PasswordServiceClient()
        For i = 1 To 4
            Assert.Equal(IPasswordService.Error.PasswordIncorrect, CType(client.ChangePassword(name, "wrong", "Other-Pass-5678").Error.Code, IPasswordService.Error))
        Next
        Assert.True(client.ChangePassword(name, "Secret-Pass-1234", "Other-Pass-5678").HasError)
        Using New DataSession
            Dim account = PC.User.LoadByName(name)
            Assert.True(account.IsLocked)
            Assert.True(account.Properties.VerifyPassword("Secret-Pass-1234"))
        End Using
    End Sub

End Class
