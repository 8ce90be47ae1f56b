' Stand-in for Katana's OpenID Connect middleware (Microsoft.Owin.Security.OpenIdConnect), which is not
' to be had here: the settings that AzureADAuthenticator gives it. The stand-in middleware holds them
' and never calls the identity provider (Azure AD, a sign-in service that can't be had here).
Imports System.Net.Http

Namespace Microsoft.Owin.Security.OpenIdConnect

    Public Class OpenIdConnectAuthenticationOptions

        ''' <summary>The application's id at the identity provider.</summary>
        Public Property ClientId As String

        ''' <summary>The identity provider's address (login URL and tenant).</summary>
        Public Property Authority As String

        ''' <summary>Where the identity provider sends the browser after a sign-out.</summary>
        Public Property PostLogoutRedirectUri As String

        ''' <summary>The client that would reach the identity provider (through a proxy, if set).</summary>
        Public Property Backchannel As HttpClient

        Public Property Notifications As OpenIdConnectAuthenticationNotifications

    End Class

End Namespace
