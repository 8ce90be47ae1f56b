' Stand-in for Katana's OpenID Connect middleware (Microsoft.Owin.Security.OpenIdConnect), which is not
' to be had here: the app-builder call that adds the stand-in middleware to the OWIN pipeline.
Imports System.Runtime.CompilerServices
Imports Microsoft.Owin.Security.OpenIdConnect

Namespace Owin

    Public Module OpenIdConnectAuthenticationExtensions

        <Extension>
        Public Function UseOpenIdConnectAuthentication(app As IAppBuilder, options As OpenIdConnectAuthenticationOptions) As IAppBuilder
            Return app.Use(GetType(OpenIdConnectAuthenticationMiddleware), options)
        End Function

    End Module

End Namespace
