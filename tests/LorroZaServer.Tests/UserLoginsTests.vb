Imports Sydatra.Core.Security
Imports Sydatra.Data.Audit
Imports Sydatra.Services.Collections
Imports LorroZa.Services.Security

''' <summary>
''' The login statistics (UserQueries) read through the user service's client after sign-ins through the login
''' service's client, as the Manage area's users screen asks for them.
''' </summary>
Public Class UserLoginsTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub EachSignInIsCountedInItsMonthForTheUserAndByDepartment()
        ' The administrator's first password stands, past the change that the first sign-in asks for.
        Using CurrentUser.AsSystem()
            Using New DataSession
                LorroZa.Core.Security.User.LoadByName("admin").IsPasswordChangeRequired = False
            End Using
        End Using
        AuditEngine.IsEnabled = True
        Try
            For i = 1 To 2
                Dim login = New LoginServiceClient().Login(New CredentialsDTO With {.Username = "admin", .Password = "admin"})
                Assert.False(login.HasError, login.Error?.Message)
            Next
        Finally
            AuditEngine.IsEnabled = False
        End Try

        Using CurrentUser.AsUser("admin")
            Dim adminID As Integer
            Using New DataSession
                adminID = LorroZa.Core.Security.User.LoadByName("admin").Id
            End Using
            Dim client As New UserServiceClient()
            Dim month = client.GetUserLogins(New UserLoginsRequest With {.Months = 1, .UserIDs = New IntegerCollection({adminID})})
            Assert.False(month.HasError, month.Error?.Message)
            Assert.Equal({(Date.Now.Month, 2)}, month.Data.Select(Function(r) (r.Month, r.Count)))
            Assert.Equal(2, client.GetUserLogins(New UserLoginsRequest With {.Months = 1}).Data.Single().Count)
            ' The same month a year before holds no sign-in, though this month's count is cached.
            Assert.Empty(client.GetUserLogins(New UserLoginsRequest With {.Months = 1, .Cutoff = Date.Now.AddYears(-1)}).Data)

            Dim byDepartment = client.GetUserLogins(New UserLoginsRequest With {.ByDepartment = True})
            Assert.Equal(2, byDepartment.Data.Single(Function(r) r.Department Is Nothing).Count)
        End Using
    End Sub

End Class
