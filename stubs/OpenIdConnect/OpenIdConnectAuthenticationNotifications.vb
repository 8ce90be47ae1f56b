' Stand-in for Katana's OpenID Connect middleware (Microsoft.Owin.Security.OpenIdConnect), which is not
' to be had here: the callbacks that AzureADAuthenticator hands to the middleware (their notification
' types come from the served Microsoft.Owin.Security). The stand-in never talks to an identity provider,
' so it never raises them.
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Microsoft.Owin.Security.Notifications

Namespace Microsoft.Owin.Security.OpenIdConnect

    Public Class OpenIdConnectAuthenticationNotifications

        ''' <summary>Signing in at the identity provider failed.</summary>
        Public Property AuthenticationFailed As Func(Of AuthenticationFailedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task)

        ''' <summary>The identity provider's token was checked: its ticket names the user.</summary>
        Public Property SecurityTokenValidated As Func(Of SecurityTokenValidatedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task)

        ''' <summary>A message came back from the identity provider.</summary>
        Public Property MessageReceived As Func(Of MessageReceivedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task)

        ''' <summary>The browser is about to be sent to the identity provider.</summary>
        Public Property RedirectToIdentityProvider As Func(Of RedirectToIdentityProviderNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions), Task)

    End Class

End Namespace
