' Base controller for the hub area. Every action passes the license, maintenance-mode and
' authorization filters, and the session is read-only. It also maps request URLs onto the "hub"
' root. RootedPrefix and RootlessPrefix both start with the lower-cased virtual directory, so the
' URL checks ignore the casing of the request.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports LorroZa.Web.Shared.Modules
Imports Sydatra.Client.Environment
Imports LorroZa.Client.Shared.Web
Imports LorroZa.Client.Shared.Web.Filters

<LicenseCheck>
<HandleMaintenanceMode>
<HandleMaintenanceModeUserSettings>
<Authorize()>
<AuthorizeUser>
<SessionState(System.Web.SessionState.SessionStateBehavior.[ReadOnly])>
Public Class HubAreaController
    Inherits ControllerBase

    Public Overrides ReadOnly Property ViewNamePrefix As String
        Get
            Return "~/areas/hub/"
        End Get
    End Property

    Public Overrides ReadOnly Property RouteRoot As String
        Get
            Return $"~/{RootName}"
        End Get
    End Property

    Public ReadOnly Property RootName As String
        Get
            Return "hub"
        End Get
    End Property

    Public ReadOnly Property UrlUsesRoot() As Boolean
        Get
            Return Request.Url.AbsolutePath.ToLower().StartsWith(RootedPrefix)
        End Get
    End Property

    Public Function GetPathUsingRoot() As String
        Dim url = Request.Url.OriginalString.ToLower()
        If UrlUsesRoot Then Return url
        Dim pathStart = url.IndexOf("/"c, url.IndexOf("//") + 2)
        ' A URL with no path, or whose path does not begin with the virtual directory, comes back
        ' unchanged apart from lower-casing.
        If pathStart < 0 OrElse url.Length - pathStart < RootlessPrefix.Length OrElse
            String.CompareOrdinal(url, pathStart, RootlessPrefix, 0, RootlessPrefix.Length) <> 0 Then Return url
        Return url.Insert(pathStart + RootlessPrefix.Length, $"/{RootName}")
    End Function

    Protected ReadOnly Property RootedPrefix() As String
        Get
            Return $"/{ClientEnvironment.VirtualDirectory.ToLower()}/{RootName}"
        End Get
    End Property

    Protected ReadOnly Property RootlessPrefix() As String
        Get
            Return $"/{ClientEnvironment.VirtualDirectory.ToLower()}"
        End Get
    End Property

End Class
