Imports System.Security.Claims
Imports Sydatra.Client.Web
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Owin
Imports LorroZa.Services.Security

Namespace Authentication
    ''' <summary>
    ''' Signs users in with a user name and password checked by the services layer, and keeps the
    ''' session in an application-specific authentication cookie.
    ''' </summary>
    Public Class LocalAuthenticator
        Inherits Authenticator

        Public Sub New()
        End Sub
        Public Overrides Sub Configure(app As IAppBuilder)
            MyBase.Configure(app)
            ' Turned on here because Login adds this cookie after each successful sign-in.
            LastRequestCookie.Enabled = True
            ' The cookie name includes the application id and the path is limited to the virtual
            ' directory, so applications on the same host keep separate cookies. Unauthenticated
            ' requests are sent to LoginPath.
            app.UseCookieAuthentication(New CookieAuthenticationOptions() With {
                 .CookieName = $"Auth-{ClientEnvironment.ApplicationID}",
                .AuthenticationType = AUTH_TYPE,
                .LoginPath = New PathString("/Shared/Account/LogIn"),
                .LogoutPath = New PathString("/Shared/Account/LogOut"),
                .CookieSecure = CookieSecureOption.SameAsRequest,
                .CookieHttpOnly = True,
                .CookiePath = $"/{ClientEnvironment.VirtualDirectory}"
            })
        End Sub

        ''' <summary>
        ''' Authenticates on the webserver by calling out to the services layer.
        ''' </summary>
        ''' <param name="credentials"></param>
        ''' <returns></returns>
        Public Overrides Function Login(Optional credentials As AuthenticatorCredentials = Nothing) As LoginResult
            ' Expects a credentials object carrying both user name and password. On a service
            ' error the user stays signed out and the service's code and message are returned.
            Dim result = DirectCast(New LoginServiceClient(), ILoginService).Login(New CredentialsDTO() With {
                .Username = credentials.UserName,
                .Password = credentials.Password
            })
            If result.HasError Then
                Return New LoginResult(False, New LoginError() With {
                    .Code = result.Error.Code,
                    .Message = result.Error.Message
                })
            End If
            ' The sign-in is non-persistent, so the cookie lasts only for the browser session. The
            ' identity's type must equal AUTH_TYPE for the cookie middleware above to issue it.
            AuthenticationManager.SignIn(New AuthenticationProperties() With {
                .IsPersistent = False
            }, GenerateIdentity(credentials.UserName))
            LastRequestCookie.Add()
            ' The session id is replaced only after a successful sign-in.
            Me.RotateSessionID()
            Return New LoginResult(True, Nothing)
        End Function
        Public Overrides Sub Logout()
            AuthenticationManager.SignOut(AUTH_TYPE)
        End Sub

        Protected Overrides Function IsAuthenticationModeAligned() As Boolean
            Return (ServiceAuthMode = LorroZa.Services.Security.AuthenticationMode.Local AndAlso ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.Local)
        End Function
#Region "Support Functions"
        ''' <summary>
        ''' Uses the standard name claim type, which ClaimsIdentity uses by default for Name, so
        ''' Identity.Name returns the given user name.
        ''' </summary>
        Private Function GenerateIdentity(userName As String) As ClaimsIdentity
            Dim claims = New List(Of Claim)() From {
                New Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/name", userName)
            }
            ' create identity
            Return New ClaimsIdentity(claims, AUTH_TYPE)
        End Function
#End Region
    End Class
End Namespace
