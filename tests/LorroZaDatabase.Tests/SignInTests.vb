Imports Sydatra.Core.Security
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security

''' <summary>
''' What signing in reads and writes (LoginService with User): the administrator that the install seeds, its
''' password, groups and licence, and the last sign-in saved back.
''' </summary>
Public Class SignInTests

    Public Sub New()
        Installed.Init()
    End Sub

    <Fact>
    Public Sub TheSeededAdministratorSignsInAndTheSignInIsSaved()
        Dim signedIn As Date
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim usr = User.LoadByName("ADMIN")
                Assert.True(usr.Properties.VerifyPassword("admin"))
                Assert.False(usr.Properties.VerifyPassword("wrong"))
                Assert.True(usr.IsApproved AndAlso usr.IsVerified AndAlso usr.IsPasswordChangeRequired)
                Assert.NotEqual(UserLicenseType.None, usr.LicenseType)
                Assert.True(usr.IsAdmin() AndAlso usr.IsSysAdmin())
                Assert.Equal(3, usr.GetGroupIDs().Count)
                usr.LastLogin = Date.Now
                signedIn = usr.LastLogin.Value
            End Using

            Using New DataSession
                Assert.Equal(signedIn.ToString("s"), User.LoadByName("admin").LastLogin.Value.ToString("s"))
                Assert.Null(User.LoadByName("nobody"))
            End Using
        End Using
    End Sub

End Class
