Imports Sydatra.Core.Security
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Security

''' <summary>
''' Self-registration with an e-mail domain whitelist (security.email.domain.whitelist) set.
''' </summary>
Public Class RegistrationDomainTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub AnAddressAtADomainThatOnlyEndsLikeAWhitelistedOneIsRefused()
        Dim name = "dom" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsSystem()
            Using New DataSession
                SystemSetting.SetEnumValue("security.registration.mode", RegistrationMode.Approval)
                SystemSetting.SetStringValue("security.email.domain.whitelist", "example.com")
            End Using
            Try
                Dim resp = New RegistrationServiceClient().RegisterUser(New RegisterDTO With {
                    .Username = name, .Password = "Secret-Pass-1234", .Email = name & "@myexample.com", .FirstName = "Dom"})
                Assert.True(resp.HasError)
                Assert.Equal(CInt(IRegistrationService.Error.EmailDomainNotAllowed), resp.Error.Code)
            Finally
                Using New DataSession
                    SystemSetting.SetStringValue("security.email.domain.whitelist", Nothing)
                End Using
            End Try
        End Using
    End Sub

End Class
