' Drives maintenance mode through a maintenance service client: scheduling or starting it,
' stopping it, setting the message users see, and managing which users may still get in. Every
' action passes service errors to RuleViolationManager.Throw. Each action that changes settings
' then calls MaintenanceSettings.Current.Refresh, so the in-process settings match what the
' service stored. The user actions return the refreshed user list, while GetStatus and GetMessage
' read the settings straight from the service.
Imports System.Net
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services.Collections
Imports Sydatra.Services.CrossCutting
Imports LorroZa.Models
Imports LorroZa.Services.Settings
Imports LorroZa.Web.Manage.Modules
Imports LorroZa.Web.Manage.Modules.Maintenance
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Services.Security
Imports LorroZa.Web.Resources
Imports LorroZa.Client.Shared

Public Class MaintenanceController : Inherits ManageAreaController

    Private _maintenanceService As IMaintenanceService = New MaintenanceServiceClient()

    <HttpPost>
    Function AddUsers(ids As List(Of Integer)) As ActionResult
        Dim collection As New IntegerCollection(ids)
        Dim result = _maintenanceService.AddUsers(collection)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        ' Refresh has to run before GetMaintenanceUsers, or the returned list would not yet show
        ' the users just added; RemoveUsers relies on the same order.
        MaintenanceSettings.Current.Refresh()
        Dim users = MaintenanceSettings.Current.GetMaintenanceUsers(False)
        Return JsonNet(users)
    End Function

    <HttpGet>
    Function GetMessage() As ActionResult
        Dim message As String
        Dim result = _maintenanceService.GetSettings()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        ' A Message that is Nothing, empty or whitespace only falls back to DefaultMessage; e.g. "
        ' " returns the default text.
        If String.IsNullOrWhiteSpace(result.Data.Message) Then

            message = result.Data.DefaultMessage
        Else
            message = result.Data.Message

        End If

        Return JsonNet(New With {
            .content = message
        })
    End Function

    <HttpGet>
    Function GetStatus() As ActionResult
        Dim result = _maintenanceService.GetSettings()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        ' A scheduled start is returned in UTC; with no start the property is serialized as null.
        If result.Data.StartAt IsNot Nothing Then
            Return JsonNet(New With {
            .StartAt = result.Data.StartAt.Value.ToUniversalTime()
        })
        End If
        Return JsonNet(New With {
            .StartAt = CType(Nothing, Object)
        })
    End Function

    <HttpGet>
    Function Index() As ActionResult
        Dim result = _maintenanceService.GetSettings()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        ' Combines the stored settings with a preview built from the application name and the
        ' maintenance screen's icon, tagline and title, plus the allowed users. Unlike the user
        ' actions, this reads the users without a Refresh and passes True to GetMaintenanceUsers.
        Return JsonNetResult.GetResult(
            New With {.settings = result.Data,
                .preview = New With {
                        .applicationName = ClientEnvironment.ApplicationName,
                        .icon = MessageScreen.APPLICATION_UNDER_MAINTENANCE_ICON,
                        .tagline = MessageScreen.APPLICATION_UNDER_MAINTENANCE_TAGLINE,
                        .title = MessageScreen.APPLICATION_UNDER_MAINTENANCE_TITLE
                        }, .allowedUsers = MaintenanceSettings.Current.GetMaintenanceUsers(True)})
    End Function

    <HttpDelete>
    Function RemoveUsers(ids As List(Of Integer)) As ActionResult
        Dim collection As New IntegerCollection(ids)
        Dim result = _maintenanceService.RemoveUsers(collection)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        MaintenanceSettings.Current.Refresh()
        Dim users = MaintenanceSettings.Current.GetMaintenanceUsers(False)
        Return JsonNet(users)
    End Function

    <HttpPost>
    <ValidateModelState>
    Function Schedule(model As ScheduleDTO) As ActionResult
        ' StartAt.Value throws if the model has no start time. The value is converted to UTC, with
        ' an Unspecified Kind treated as local time, and the request itself is echoed back.
        Dim req = New ScheduleRequest With {
                       .StartAt = model.StartAt.Value.ToUniversalTime()
                   }
        Dim result = _maintenanceService.Schedule(req)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If
        MaintenanceSettings.Current.Refresh()
        Return JsonNet(req)
    End Function

    <HttpPost>
    <ValidateInput(False)>
    Function SetMessage(content As String) As ActionResult
        Dim result = _maintenanceService.SetMessage(content)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If
        MaintenanceSettings.Current.Refresh()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Function Start() As ActionResult

        ' Starting now is simply a schedule whose start time is the current time in UTC, sent
        ' through the same Schedule call.
        Dim req = New ScheduleRequest With {
         .StartAt = Now.ToUniversalTime()
     }

        Dim result = _maintenanceService.Schedule(req)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        MaintenanceSettings.Current.Refresh()
        Return JsonNet(req)
    End Function

    <HttpPost>
    Function [Stop]() As ActionResult
        Dim result = _maintenanceService.Disable()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        MaintenanceSettings.Current.Refresh()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function
End Class
