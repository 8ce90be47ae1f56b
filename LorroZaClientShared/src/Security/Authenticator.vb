' Signs users in and out of OWIN cookie authentication, checking credentials against a login
' service first. A successful password login issues a non-persistent identity holding only the
' user name, expiring 20 minutes later. It can optionally replace the ASP.NET session ID. Sign-in,
' sign-out and rotation go through HttpContext.Current, so they need a live request with a
' session.
Imports System.Security.Claims
Imports System.Web
Imports System.Web.SessionState
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Sydatra.Services
Imports LorroZa.Services.Security

Namespace Security
Public Class Authenticator
#Region "Properties"

    ''' <summary>
    ''' One client instance is shared by every caller in the process.
    ''' </summary>
    Private Shared _loginService As ILoginService = New LoginServiceClient

    Private Shared ReadOnly Property Authentication As IAuthenticationManager
        Get
            Return HttpContext.Current.GetOwinContext().Authentication
        End Get
    End Property

#End Region

#Region "Functions"

    Public Shared Function Login(userName As String, password As String, shouldRotateSessionId As Boolean) As ServiceResponse
        'validate with the service
        Dim response As ServiceResponse(Of UserDTO) = _loginService.Login(New CredentialsDTO With {.Username = userName, .Password = password})
        ' On error no cookie is issued, but the response is still returned so the caller can read
        ' it.
        If response.HasError = False Then
            'If validated, login by creating security context
            Authentication.SignIn(
                New AuthenticationProperties With {.IsPersistent = False, .ExpiresUtc = DateTime.UtcNow.AddMinutes(20)},
                GenerateIdentity(userName))
            ' Rotation is opt-in and discards all session data, so nothing stored before login
            ' survives it.
            If shouldRotateSessionId Then
                RotateSessionID()
            End If
        End If
        Return response
    End Function

    Public Shared Sub Login(userName As String)
        ' Outside Windows integrated mode this does nothing, and even inside it the response is
        ' ignored and no cookie is issued.
        If (Sydatra.Client.Environment.ClientEnvironment.AuthenticationMode = Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.WindowsIntegrated) Then
            'validate with service
            _loginService.Login(New CredentialsDTO With {.Username = userName})
        End If
    End Sub

    Public Shared Sub Logout()
        ' The scheme name must match the one used in GenerateIdentity, or the login cookie is not
        ' removed.
        Authentication.SignOut("ApplicationCookie")
    End Sub

    Private Shared Function GenerateIdentity(userName As String) As ClaimsIdentity
        Dim claims As List(Of Claim) = New List(Of Claim) From {
                New Claim(ClaimTypes.Name, userName)
                }
        Return New ClaimsIdentity(claims, "ApplicationCookie")
    End Function

    'Solution to handle session fixation
    'See: https://www.owasp.org/index.php/Session_fixation
    Private Shared Sub RotateSessionID()
        ' Empties and abandons the old session so its data cannot carry over to the new ID.
        HttpContext.Current.Session.Clear()
        HttpContext.Current.Session.Abandon()
        HttpContext.Current.Session.RemoveAll()

        ' Blanking the response cookie stops the browser from sending the old ID back.
        If HttpContext.Current.Request.Cookies("ASP.NET_SessionId") IsNot Nothing Then
            HttpContext.Current.Response.Cookies("ASP.NET_SessionId").Value = String.Empty
        End If

        Dim SessionIDManager As SessionIDManager = New SessionIDManager()
        Dim newSessionId As String = SessionIDManager.CreateSessionID(HttpContext.Current)
        ' The literals fill SaveSessionID's two output parameters, whose results are discarded.
        SessionIDManager.SaveSessionID(HttpContext.Current, newSessionId, False, True)


    End Sub

#End Region

End Class
End Namespace
