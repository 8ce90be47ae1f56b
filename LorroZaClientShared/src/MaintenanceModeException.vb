' Signals maintenance mode; unlike its siblings, its message text is read from
' MaintenanceSettings.Current, which may create the settings and fetch them from the service on
' first use.
Imports LorroZa.Web.Resources

Public Class MaintenanceModeException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New(
            MessageScreen.APPLICATION_UNDER_MAINTENANCE_ICON,
            MessageScreen.APPLICATION_UNDER_MAINTENANCE_TAGLINE,
            MessageScreen.APPLICATION_UNDER_MAINTENANCE_TITLE,
            MaintenanceSettings.Current.Message
        )
    End Sub

End Class
