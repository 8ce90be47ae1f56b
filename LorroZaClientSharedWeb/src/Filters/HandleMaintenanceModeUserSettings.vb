Imports LorroZa.Services.Security
Imports LorroZa.Services.Config

Namespace Filters
Public Class HandleMaintenanceModeUserSettings
    Inherits System.Web.Mvc.ActionFilterAttribute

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
        ' Set order to 9 to leave time for handlers to create their environment for the client
        Order = 9
    End Sub

    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        MyBase.OnActionExecuting(filterContext)

        ' Only attempt to add a user 
        If Maintenance.IsScheduled OrElse Maintenance.IsOn Then
            ' This runs on every action while maintenance is scheduled or on, so AddUser is called
            ' again for the same administrator.
            UpdateUserMaintenanceSettings()
        End If
    End Sub

    Private Function IsUserAnAdministrator() As Boolean
        Return If(User Is Nothing, False, User.Roles.Contains("Administrators") OrElse User.Roles.Contains("System Administrators"))
    End Function

    Private Sub UpdateUserMaintenanceSettings()
        Dim IsAdministrator As Boolean = False

        ' The fourth argument is always False. The last one is always True, because only
        ' administrators reach the AddUser call.
        If User IsNot Nothing Then

            ' Determine the users permissions
            IsAdministrator = IsUserAnAdministrator()

            ' Only administrators are added to the list.
            ' We don't want to pollute the settings with
            ' every user that logged on the site.
            If IsAdministrator Then Maintenance.AddUser(User.Id, User.Name, User.DisplayName, False, IsAdministrator)
        End If

    End Sub

End Class
End Namespace
