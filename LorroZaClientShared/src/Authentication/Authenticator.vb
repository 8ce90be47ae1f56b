Imports LorroZa.Services.Security
Imports System.Web
Imports Owin
Imports Microsoft.Owin.Security

Namespace Authentication
    Public MustInherit Class Authenticator
        Protected Const SESSION_ID_COOKIE_NAME = "ASP.NET_SessionId"
        Protected Const AUTH_TYPE = "ApplicationCookie"

        Private Shared _current As Authenticator

        ''' <summary>
        ''' Starts at a zero span, so SessionTimerEnabled stays False until a subclass sets a
        ''' positive timeout through SessionTimerExpires.
        ''' </summary>
        Private _sessionTimerTimeout As TimeSpan? = New TimeSpan(0, 0, 0)

        Public ReadOnly Property SessionTimerEnabled As Boolean
            Get
                If Me.SessionTimerExpires.HasValue Then
                    ' A zero or negative span counts as disabled; for example, 20 minutes is
                    ' 12,000,000,000 ticks and gives True.
                    Return Me.SessionTimerExpires.Value.Ticks > 0
                End If
                Return False
            End Get
        End Property
        Public Property SessionTimerExpires As TimeSpan?
            Get
                Return _sessionTimerTimeout
            End Get
            Protected Set(value As TimeSpan?)
                _sessionTimerTimeout = value
            End Set
        End Property
        Public MustOverride Function Login(Optional credentials As AuthenticatorCredentials = Nothing) As LoginResult
        ''' <summary>
        ''' Stays Nothing until AssignCurrent runs, and the one shared instance serves every request
        ''' in the application domain.
        ''' </summary>
        Public Shared ReadOnly Property Current() As Authenticator
            Get
                Return _current
            End Get
        End Property
        Protected ReadOnly Property ServiceAuthMode() As LorroZa.Services.Security.AuthenticationMode
            Get
                ' Each read builds a new client and makes one service call, so every read costs a
                ' round trip.
                Return DirectCast(New LoginServiceClient(), ILoginService).GetAuthenticationMode().Data
            End Get
        End Property
        Protected ReadOnly Property AuthenticationManager() As IAuthenticationManager
            Get
                Return HttpContext.Current.GetOwinContext().Authentication
            End Get
        End Property
        Protected ReadOnly Property Debug() As Boolean
            Get
                ' The setting is lower-cased when found and replaced by "False" when missing, and
                ' Convert.ToBoolean accepts either case of True and False.
                Return Convert.ToBoolean(GetAppSetting("authentication:debug", "False", True))
            End Get
        End Property
        Public Overridable Sub Logout()
        End Sub
        Public Overridable Sub Configure(app As IAppBuilder)
            ' An override that skips this base call also skips the check that the site's mode
            ' matches the service's, and a mismatch throws while the application is being
            ' configured.
            CheckAuthenticationModeAlignment()
        End Sub
        Public Shared Sub AssignCurrent(authenticator As Authenticator)
            _current = authenticator
        End Sub
        Public Overridable Function RequiresLoginOnSessionStart() As Boolean
            Return False
        End Function

        Private Sub CheckAuthenticationModeAlignment()
            If Not IsAuthenticationModeAligned() Then
                Throw New Exception(Global.LorroZa.Web.Resources.Authentication.AuthModeMismatch)
            End If
        End Sub
        Protected MustOverride Function IsAuthenticationModeAligned() As Boolean
        ''' <summary>
        ''' Retrieves AppSettings by Id. If a default value is not provide then
        ''' an exception is thrown if the setting is not found.
        ''' </summary>
        ''' <param name="id"></param>
        ''' <param name="defaultValue"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetAppSetting(id As String, Optional defaultValue As String = Nothing, Optional Safe As Boolean = False) As String
            Try
                ' A missing key yields Nothing, whose ToLower throws. The catch then returns the
                ' default, or Nothing when Safe is set, or else a named error. A found value comes
                ' back lower-cased, but the default comes back as given.
                Return System.Web.Configuration.WebConfigurationManager.AppSettings(id).ToLower()
            Catch ex As Exception
                If defaultValue IsNot Nothing Then
                    Return defaultValue
                End If
                If Safe Then
                    Return Nothing
                End If
                Throw New Exception($"AppSetting ""{id}"" is required but was not found in web.config.")
            End Try
        End Function

        ''' <summary>
        ''' Issues a new session id so that an id known before sign-in no longer applies, and drops
        ''' the old session's data first.
        ''' </summary>
        Protected Overridable Sub RotateSessionID()
            HttpContext.Current.Session.Clear()
            HttpContext.Current.Session.Abandon()
            HttpContext.Current.Session.RemoveAll()
            ' Blanks the outgoing cookie only when the browser sent one.
            If HttpContext.Current.Request.Cookies(SESSION_ID_COOKIE_NAME) IsNot Nothing Then
                HttpContext.Current.Response.Cookies(SESSION_ID_COOKIE_NAME).Value = String.Empty
            End If
            Dim sessionIDMgr = New System.Web.SessionState.SessionIDManager
            ' Reads the sessionState configuration, which Mono's manager needs before SaveSessionID.
            sessionIDMgr.Initialize()
            Dim sessionID = sessionIDMgr.CreateSessionID(HttpContext.Current)
            Dim redirected, IsAdded As Boolean
            ' Writes the new id to the response cookie, and the redirected and added outputs are
            ' not read afterwards.
            sessionIDMgr.SaveSessionID(HttpContext.Current, sessionID, redirected, IsAdded)
        End Sub
    End Class
End Namespace
