Imports System.Security.Claims
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Notifications
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Owin
Imports Sydatra.Client.Environment
Imports Sydatra.Core.Security
Imports LorroZa.Client.Shared.Authentication
Imports LorroZa.Client.Shared.Environment
Imports LorroZa.Core

''' <summary>
''' Azure AD sign-in as the OpenID Connect middleware runs it: once the identity provider's token is validated, the
''' authenticator's notification signs the named user in at the login service. No identity provider can be had here, so
''' the notification is raised as the middleware raises it, with the ticket that a validated token gives.
''' </summary>
Public Class AzureADAuthenticatorTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>Azure AD, as a site's Web.config gives it.</summary>
    Private NotInheritable Class AzureADMode
        Inherits AuthenticationModeBinding
        Protected Overrides Function Bind() As ClientEnvironment.AuthenticationModes
            Return ClientEnvironment.AuthenticationModes.AzureAD
        End Function
    End Class

    ''' <summary>The OWIN pipeline's builder, keeping the options given to the OpenID Connect middleware.</summary>
    Private NotInheritable Class Builder
        Implements IAppBuilder
        Public Options As OpenIdConnectAuthenticationOptions
        Public ReadOnly Property Properties As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements IAppBuilder.Properties
        Public Function Use(middleware As Object, ParamArray args() As Object) As IAppBuilder Implements IAppBuilder.Use
            If TypeOf args(0) Is OpenIdConnectAuthenticationOptions Then Options = CType(args(0), OpenIdConnectAuthenticationOptions)
            Return Me
        End Function
        Public Function Build(returnType As Type) As Object Implements IAppBuilder.Build
            Return Nothing
        End Function
        Public Function [New]() As IAppBuilder Implements IAppBuilder.New
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' A user whom the login service refuses (unknown while registration is disabled) is not signed in: the notification
    ''' ends the response instead of letting the middleware sign the ticket in.
    ''' </summary>
    <Fact>
    Public Sub AUserWhomTheLoginServiceRefusesIsNotSignedIn()
        Dim package As New BindingPackage
        package.Globals.AddBinding(New AzureADMode)
        package.Globals.AddBinding(New ApplicationUrlBinder)
        ClientEnvironment.Initialize(Function() New Hashtable, package)
        ' The Azure AD application, as a site's Web.config gives it (a test process has none to read).
        System.Configuration.ConfigurationManager.AppSettings.Set("authentication:azuread:appid", "1")
        System.Configuration.ConfigurationManager.AppSettings.Set("authentication:azuread:tenantid", "2")
        ' The services set to Azure AD too, through AppSetting, as the login service reads the mode.
        Using CurrentUser.AsSystem()
            Using New DataSession
                AppSetting.SetStringValue("security.authentication.mode", "AzureAD")
            End Using
        End Using
        Try
            Dim app As New Builder
            Call New AzureADAuthenticator().Configure(app)
            Dim validated As New SecurityTokenValidatedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions)(New OwinContext, app.Options) With {
                .ProtocolMessage = New OpenIdConnectMessage,
                .AuthenticationTicket = New AuthenticationTicket(New ClaimsIdentity({New Claim(ClaimTypes.Name, "nobody")}, "Cookies"), New AuthenticationProperties)}
            app.Options.Notifications.SecurityTokenValidated(validated).Wait()
            Assert.True(validated.HandledResponse)
        Finally
            Using CurrentUser.AsSystem()
                Using New DataSession
                    AppSetting.SetStringValue("security.authentication.mode", "Local")
                End Using
            End Using
        End Try
    End Sub

End Class
