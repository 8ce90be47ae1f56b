Imports System.Web.Mvc
Imports Sydatra.Client.Web.Filters
Imports LorroZa.Client.Shared.Web.Filters

''' <summary>
''' A base class for controllers in Admin.
''' </summary>
<HandleMaintenanceMode()>
<HandleMaintenanceModeUserSettings()>
<Authorize()>
<RequiresRole(RequiresRole.ADMINISTRATOR)> _
<SessionState(System.Web.SessionState.SessionStateBehavior.ReadOnly)>
Public Class ManageAreaController
    Inherits LorroZa.Web.ControllerBase

#Region " Methods "

    ''' <summary>
    ''' Overrides the base controller's view path prefix so that every controller derived from this
    ''' class points at the Manage area folder.
    ''' </summary>
    Public Overrides ReadOnly Property ViewNamePrefix() As String
        Get
            Return "~/Areas/Manage/"
        End Get
    End Property

    ''' <summary>
    ''' Root URL for the area; it matches the "Manage/..." route pattern that ManageAreaRegistration
    ''' maps.
    ''' </summary>
    Public Overrides ReadOnly Property RouteRoot() As String
        Get
            Return "~/Manage"
        End Get
    End Property

#End Region

End Class
