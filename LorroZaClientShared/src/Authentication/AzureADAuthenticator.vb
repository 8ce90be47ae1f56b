Imports System.Net
Imports System.Net.Http
Imports System.Runtime.Caching
Imports System.Security.Claims
Imports System.Text
Imports System.Web
Imports Sydatra
Imports Sydatra.Client
Imports Sydatra.Client.Environment
Imports Sydatra.Client.Serialization
Imports Sydatra.Client.Web
Imports Sydatra.Logging
Imports Sydatra.Services
Imports Microsoft.IdentityModel.Logging
Imports Microsoft.IdentityModel.Protocols
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Microsoft.Owin
Imports Microsoft.Owin.Extensions
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.Owin.Security.Notifications
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Owin
Imports LorroZa.Services.Security

Namespace Authentication
    ''' <summary>
    ''' Signs users in through Azure AD OpenID Connect, then checks the signed-in name with the
    ''' login service before the cookie middleware keeps the ticket. The return URL travels inside
    ''' the protocol state: it is wrapped on the way out in RedirectToIdentityProvider, unwrapped in
    ''' MessageReceived, and applied in SecurityTokenValidated.
    ''' </summary>
    Public Class AzureADAuthenticator
        Inherits Authenticator

        'NOTE: OIDC uses a TID in the ID so make sure the value has TID logic,
        '      otherwise you will get and error about an issuer mismatch.

        Private Const LOGIN_URL = "https://login.microsoftonline.com/"
        ''' <summary>
        ''' The default value has no trailing slash; LogoutUrl appends one before the query string
        ''' is added.
        ''' </summary>
        Private Const LOGOUT_URL = "https://login.microsoftonline.com/common/oauth2/v2.0/logout"

        Public Sub New()
        End Sub

        Private ReadOnly Property Domain() As String
            Get
                Return GetAppSetting("authentication:azuread:domain")
            End Get
        End Property

        Private ReadOnly Property TenantId() As String
            Get
                Return GetAppSetting("authentication:azuread:tenantid")
            End Get
        End Property
        Private ReadOnly Property AppId() As String
            Get
                Return GetAppSetting("authentication:azuread:appid")
            End Get
        End Property
        Private ReadOnly Property LoginUrl() As String
            Get
                ' When the login-url setting is absent, the built-in login address is used; a
                ' slash is always ensured so Authority can append the tenant directly.
                Return EnsureTrailingSlash(GetAppSetting("authentication:azuread:login-url", LOGIN_URL))
            End Get
        End Property
        Private ReadOnly Property LogoutUrl() As String
            Get
                Return EnsureTrailingSlash(GetAppSetting("authentication:azuread:logout-url", LOGOUT_URL))
            End Get
        End Property

        Private ReadOnly Property Authority() As String
            Get
                ' The issuer base is the login URL followed by the tenant id. For example, a login
                ' URL ending in "/" with tenant id "abc" gives ".../abc".
                Return $"{LoginUrl}{TenantId}"
            End Get
        End Property
        Private ReadOnly Property UseProxy() As Boolean
            Get
                ' The proxy is switched on only by a non-blank URL; the port and credentials alone
                ' have no effect.
                Return Not String.IsNullOrWhiteSpace(ProxyUrl)
            End Get
        End Property
        Private ReadOnly Property ProxyUrl() As String
            Get
                Return GetAppSetting("authentication:azuread:proxy:url", , True)
            End Get
        End Property
        Private ReadOnly Property ProxyPort() As Integer
            Get
                ' If the port setting is missing, the default of "0" gives port 0. A non-numeric
                ' value makes Convert.ToInt32 throw.
                Return Convert.ToInt32(GetAppSetting("authentication:azuread:proxy:port", "0"))
            End Get
        End Property
        Private ReadOnly Property ProxyUser() As String
            Get
                Return GetAppSetting("authentication:azuread:proxy:user", , True)
            End Get
        End Property
        Private ReadOnly Property ProxyPassword() As String
            Get
                Return GetAppSetting("authentication:azuread:proxy:password", , True)
            End Get
        End Property
        Public Overrides Sub Configure(app As IAppBuilder)
            MyBase.Configure(app)
            ' Tickets produced by OpenID Connect are persisted by the cookie middleware registered
            ' next, whose default authentication type is also "Cookies", matching the sign-out in
            ' Logout.
            app.SetDefaultSignInAsAuthenticationType("Cookies")
            app.UseCookieAuthentication(New CookieAuthenticationOptions())
            app.UseOpenIdConnectAuthentication(New OpenIdConnectAuthenticationOptions() With {
                .ClientId = AppId,
                .Authority = Authority,
                .PostLogoutRedirectUri = ClientEnvironment.ApplicationUrl,
                .Backchannel = GetHttpClient(),
                .Notifications = New OpenIdConnectAuthenticationNotifications() With {
                    .AuthenticationFailed = Function(context)
                                                ' Returns a completed task and takes no other action
                                                ' on an authentication failure.
                                                Return Task.FromResult(0)
                                            End Function,
                    .SecurityTokenValidated = Function(context)
                                                  LogClaims(context)
                                                  ' A user whom the login service refuses is not signed in: the response ends here, refused.
                                                  If Not Login(New AuthenticatorCredentials() With {
                                                                                .UserName = context.AuthenticationTicket.Identity.Name}).Success Then
                                                      context.HandleResponse()
                                                      context.Response.StatusCode = 403
                                                      Return Task.FromResult(0)
                                                  End If
                                                  ' The redirectUrl parameter exists only when
                                                  ' MessageReceived unpacked it from the state. It is
                                                  ' honoured only if it points at the same scheme,
                                                  ' host and port as the current request.
                                                  If context.ProtocolMessage.Parameters.Keys.Contains("redirectUrl") AndAlso
                                                      IsApplicationUrl(context.ProtocolMessage.Parameters("redirectUrl"), context.Request.Uri) Then
                                                      context.AuthenticationTicket.Properties.RedirectUri = context.ProtocolMessage.Parameters("redirectUrl")
                                                  End If
                                                  Return Task.FromResult(0)
                                              End Function,
                    .MessageReceived = Function(context)
                                           If context.ProtocolMessage.State IsNot Nothing Then
                                               ' The state string is the JSON that
                                               ' RedirectToIdentityProvider produced. Restoring the
                                               ' original middleware state lets the middleware's
                                               ' own state handling see the value it issued, while
                                               ' the return URL moves into a separate parameter.
                                               Dim state = JsonNet.Decode(Of AzureADState)(context.ProtocolMessage.State)
                                               context.ProtocolMessage.State = state.Source
                                               context.ProtocolMessage.Parameters.Add("redirectUrl", state.RedirectUrl)
                                           End If
                                           Return Task.FromResult(0)
                                       End Function,
                    .RedirectToIdentityProvider = Function(context)
                                                      ' Wraps the URL the user was on, together with the
                                                      ' middleware's state, into JSON so that both survive
                                                      ' the round trip through the identity provider.
                                                      context.ProtocolMessage.State = JsonNet.Encode(New AzureADState(HttpContext.Current.Request.Url.ToString(), context.ProtocolMessage.State))
                                                      Return Task.FromResult(0)
                                                  End Function
                    }
                })
            ' Makes the middleware registered above run at the Authenticate stage of the IIS
            ' integrated pipeline.
            app.UseStageMarker(PipelineStage.Authenticate)
            ' Personally identifiable details appear in IdentityModel messages only when the Debug
            ' flag is on.
            IdentityModelEventSource.ShowPII = Debug
        End Sub


        Public Overrides Function Login(Optional credentials As AuthenticatorCredentials = Nothing) As LoginResult
            ' An empty name fails at once, with no error object and no call to the service. Only
            ' the user name is sent; Azure AD has already authenticated the user, so no password
            ' is involved.
            If String.IsNullOrEmpty(credentials.UserName) Then
                Return New LoginResult(False, Nothing)
            End If
            ' Success here does not sign anyone in; the cookie middleware stores the ticket after
            ' SecurityTokenValidated returns without handling the response.
            Dim result = DirectCast(New LoginServiceClient(), ILoginService).Login(New CredentialsDTO() With {
                .Username = credentials.UserName
            })
            If result.HasError Then
                Return New LoginResult(False, New LoginError() With {
                    .Code = result.Error.Code,
                    .Message = result.Error.Message
                })
            Else
                Return New LoginResult(True, Nothing)
            End If
        End Function
        Public Overrides Sub Logout()
            AuthenticationManager.SignOut("Cookies")
            ' Clears the local cookie first, then sends the browser to the provider's logout. The
            ' URL takes the form ".../logout/?post_logout_redirect_uri=<application URL>" because
            ' LogoutUrl adds a slash.
            HttpContext.Current.Response.Redirect($"{LogoutUrl}?post_logout_redirect_uri={ClientEnvironment.ApplicationUrl}")
        End Sub
#Region "Required Abstract Method"
        Public Overrides Function RequiresLoginOnSessionStart() As Boolean
            Return True
        End Function
        Protected Overrides Function IsAuthenticationModeAligned() As Boolean
            ' True only when both the services layer and the client environment are set to Azure
            ' AD.
            Return ServiceAuthMode = LorroZa.Services.Security.AuthenticationMode.AzureAD AndAlso ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.AzureAD
        End Function

#End Region


#Region "Support Functions"

        Private Function EnsureTrailingSlash(value As String) As String
            Dim result = value
            ' A Nothing value is passed through unchanged instead of becoming "/".
            If value IsNot Nothing AndAlso Not value.EndsWith("/", StringComparison.Ordinal) Then
                result = $"{value}/"
            End If
            Return result
        End Function
        Private Function IsApplicationUrl(redirectUrl As String, requestUri As Uri) As Boolean
            Dim target As Uri = Nothing
            If String.IsNullOrEmpty(redirectUrl) OrElse requestUri Is Nothing OrElse Not Uri.TryCreate(redirectUrl, UriKind.Absolute, target) Then
                Return False
            End If
            ' Compares only scheme, host and port, without regard to case. A target that differs
            ' only in path, or in host letter case, matches; a different port or scheme does not.
            Return Uri.Compare(target, requestUri, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0
        End Function
        ''' <summary>
        ''' Builds the backchannel client the OpenID Connect middleware uses for metadata and token
        ''' requests, routed through the configured proxy when one is set.
        ''' </summary>
        Private Function GetHttpClient() As HttpClient
            Dim handler = New HttpClientHandler() With {
                .UseProxy = UseProxy
            }
            If handler.UseProxy Then
                handler.Proxy = New WebProxy(ProxyUrl, ProxyPort)
                ' Credentials are attached only when a proxy user is configured; the password may
                ' be Nothing.
                If ProxyUser IsNot Nothing Then
                    handler.Proxy.Credentials = New NetworkCredential(ProxyUser, ProxyPassword)
                End If
            End If
            Return New HttpClient(handler)
        End Function

        Private Sub LogClaims(context As SecurityTokenValidatedNotification(Of OpenIdConnectMessage, OpenIdConnectAuthenticationOptions))
            Dim builder As New StringBuilder()
            ' Writes one "type = value" line per claim, with the type lower-cased. A failure on a
            ' single claim skips only that claim, and the whole list is logged as one Error-level
            ' entry.
            For Each claim In context.AuthenticationTicket.Identity.Claims
                Try
                    builder.AppendFormat("{0} = {1}" & vbCrLf, claim.Type.ToLower(), claim.Value)
                Catch ex As Exception
                    'NOOP
                End Try
            Next
            LogManager.GetLogger(Me).Error(builder.ToString())
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Serialized form of the OpenID Connect state: the URL to return to after sign-in, and the
    ''' middleware's own state in Source.
    ''' </summary>
    Public Class AzureADState
        Public Sub New(redirectUrl As String, source As String)
            Me.RedirectUrl = redirectUrl
            Me.Source = source
        End Sub

        Public Property RedirectUrl As String

        Public Property Source As String
    End Class

End Namespace
