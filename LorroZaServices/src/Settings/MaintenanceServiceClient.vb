Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Settings
    
    ''' <summary>
    ''' Provides access to maintenance functionality.
    ''' </summary>
    
    Public NotInheritable Class MaintenanceServiceClient
    Inherits ServiceClient(Of IMaintenanceService)
    Implements IMaintenanceService

        ''' <summary>
        ''' Adds users to maintenance mode. While in this state, the user can
        ''' bypass the maintenance notification and view the home page 
        ''' (this implies that the user can login).
        ''' </summary>

        Public Function AddUsers(ByVal userIDs As IntegerCollection) As ServiceResponse Implements IMaintenanceService.AddUsers
            ' The collection is forwarded as given. No check for Nothing, an empty list or
            ' duplicate IDs is made here, so the service decides how those cases are handled.
            Return Invoke(Of ServiceResponse)(Function(service) service.AddUsers(userIDs))
        End Function

        ''' <summary>
        ''' Disables maintenance mode.
        ''' </summary>

        Public Function Disable() As ServiceResponse Implements IMaintenanceService.Disable
            Return Invoke(Of ServiceResponse)(Function(service) service.Disable)
        End Function

        ''' <summary>
        ''' Gets the configured maintenance settings.
        ''' </summary>

        Public Function GetSettings() As ServiceResponse(Of MaintenaceSettingsDTO) Implements IMaintenanceService.GetSettings
            Return Invoke(Of ServiceResponse(Of MaintenaceSettingsDTO))(Function(service) service.GetSettings)
        End Function

        ''' <summary>
        ''' Removes users from maintenance mode.
        ''' </summary>

        Public Function RemoveUsers(ByVal userIDs As IntegerCollection) As ServiceResponse Implements IMaintenanceService.RemoveUsers
            Return Invoke(Of ServiceResponse)(Function(service) service.RemoveUsers(userIDs))
        End Function

        ''' <summary>
        ''' Runs the maintenance task. This initiates maintenance mode.
        ''' </summary>

        Public Function Schedule(ByVal req As ScheduleRequest) As ServiceResponse Implements IMaintenanceService.Schedule
            ' Scheduling is the step that starts maintenance mode. The users added with AddUsers
            ' are the ones who can still reach the home page while it is on.
            Return Invoke(Of ServiceResponse)(Function(service) service.Schedule(req))
        End Function

        ''' <summary>
        ''' Sets the maintenance message.
        ''' </summary>

        Public Function SetMessage(ByVal message As String) As ServiceResponse Implements IMaintenanceService.SetMessage
            ' The message is passed through unchanged. It is not trimmed or checked for Nothing or
            ' an empty value here.
            Return Invoke(Of ServiceResponse)(Function(service) service.SetMessage(message))
        End Function

    End Class

End Namespace
