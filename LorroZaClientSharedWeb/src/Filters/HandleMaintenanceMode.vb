' Authorization filter that throws MaintenanceModeException while maintenance is on, unless the
' current user is a listed maintenance user or holds an administrator role. Both user checks
' return False when the environment has no user, so anonymous requests are blocked during
' maintenance.
Imports LorroZa.Services
Imports LorroZa.Services.Security
Imports LorroZa.Web
Imports LorroZa.Services.Config
Imports System.Web.Mvc
Imports System

Namespace Filters
Public Class HandleMaintenanceMode
    Inherits ActionFilterAttribute
    Implements IAuthorizationFilter

    Public ReadOnly Property Maintenance As MaintenanceSettings
        Get
            Return MaintenanceSettings.Current
        End Get
    End Property

    Public ReadOnly Property User As User
        Get
            Return ClientEnvironment.User
        End Get
    End Property

    Public Sub New()
        ' Set order to 9 to leave time for handlers to create 
        'their environment for the client
        Order = 9
    End Sub

    Public Sub OnAuthorization(ByVal context As System.Web.Mvc.AuthorizationContext) Implements System.Web.Mvc.IAuthorizationFilter.OnAuthorization
        ' AndAlso short-circuits, so the user checks run only while maintenance is on.
        If Maintenance.IsOn AndAlso Not IsMaintenanceUser() AndAlso Not IsAdministrator() Then
            Throw New MaintenanceModeException()
        End If
    End Sub

    Private Function IsMaintenanceUser() As Boolean
        Return If(User Is Nothing, False, IsMaintenanceUser(User.Name))
    End Function

    Private Function IsMaintenanceUser(ByVal userName) As Boolean
        Return Maintenance.IsMaintenanceUser(userName)
    End Function

    Private Function IsAdministrator() As Boolean
        ' Same two role names as AuthorizeAdministrator checks.
        Return If(User Is Nothing, False, User.Roles.Contains("Administrators") OrElse User.Roles.Contains("System Administrators"))
    End Function

End Class
End Namespace
