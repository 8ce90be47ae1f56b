' Stand-in for Katana's OpenID Connect middleware (Microsoft.Owin.Security.OpenIdConnect), which is not
' to be had here. Azure AD is a sign-in service that can't be had here: this middleware lets every
' request pass to the next one and never signs anyone in (local authentication is the mode that runs).
Imports Microsoft.Owin

Namespace Microsoft.Owin.Security.OpenIdConnect

    Public Class OpenIdConnectAuthenticationMiddleware
        Inherits OwinMiddleware

        Public Sub New([next] As OwinMiddleware, options As OpenIdConnectAuthenticationOptions)
            MyBase.New([next])
        End Sub

        Public Overrides Function Invoke(context As IOwinContext) As Task
            Return [Next].Invoke(context)
        End Function

    End Class

End Namespace
