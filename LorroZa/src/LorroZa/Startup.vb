' Runs at OWIN start-up. It selects the authenticator matching the configured authentication mode,
' makes it current, and lets it configure the OWIN pipeline.
Imports Sydatra.Client.Environment
Imports Sydatra.Client.Web
Imports Microsoft.Owin
Imports Owin
Imports LorroZa.Client.Shared.Authentication

<Assembly: OwinStartupAttribute(GetType(LorroZa.StartUp))>
Namespace LorroZa
Public Class StartUp : Inherits ApplicationStartup
    Public Overrides Sub Configure(app As IAppBuilder)
        Select Case Sydatra.Client.Environment.ClientEnvironment.AuthenticationMode
            Case Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.WindowsAuthentication
                Authenticator.AssignCurrent(New WindowsAuthenticator)
            Case Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.LocalAuthentication
                Authenticator.AssignCurrent(New LocalAuthenticator)
            Case Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.AzureAuthentication
                Authenticator.AssignCurrent(New AzureADAuthenticator)
        End Select

        ' If the mode matches none of the three cases, nothing is assigned here, and Configure
        ' runs on whatever Authenticator.Current already holds.
        Authenticator.Current.Configure(app)
    End Sub

End Class
End Namespace
