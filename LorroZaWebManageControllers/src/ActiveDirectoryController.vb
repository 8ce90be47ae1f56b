' Exposes Active Directory sync operations as JSON endpoints that pass each request to a sync
' service client. The four sync actions share one sequence: call the service, hand any error to
' RuleViolationManager.Throw, and reply with a TaskStart holding the task ID of the work the
' service started, so the client can follow that task. DeleteDomain replies differently, with
' either a confirmation request or a bare 200 status.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Services.CrossCutting
Imports Sydatra.Services.CrossCutting.ExceptionManagement
Imports Sydatra.Services.Tasks
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Client.Web.UI.Components
Imports Sydatra.Client.Web.UI.Components.Buttons
Imports Sydatra.Client.Web.UI.Components.Icons
Imports Sydatra.Client.Web.UI.Components.Display
Imports Sydatra.Client.Web.UI.Components.Inputs
Imports Sydatra.Client.Web.UI.Components.Inputs.Forms
Imports Sydatra.Client.Web.UI.Components.Inputs.Options
Imports Sydatra.Client.Web.UI.Grid
Imports Sydatra.Client.Web.UI.Tabs
Imports System.Security.Principal
Imports System.Web
Imports LorroZa.Models
Imports LorroZa.Services.Security
Imports LorroZa.Web.Manage.Modules
Imports LorroZa.Web.Shared.Modules
Public Class ActiveDirectoryController
    Inherits ManageAreaController

    ''' <summary>
    ''' A new client is created with each controller instance and shared by all of its actions.
    ''' </summary>
    Private _syncService As ISyncService = New SyncServiceClient()

    <HttpGet>
    Function Index() As ActionResult
        ' Only a view state ID keyed by "SyncSettings" is returned; no settings data is loaded
        ' here.
        Dim result = New With {
            .viewStateId = QueryUtility.GetViewStateId("SyncSettings")
        }
        Return JsonNetResult.GetResult(result)
    End Function

    ' sync
    <HttpPost>
    Public Function SyncGroup(id As Integer) As ActionResult
        ' The id goes to the service unchecked, and the reply reports the started task rather than
        ' any sync result; SyncGroups, SyncUser and SyncUsers repeat this with only the service
        ' call changed.
        Dim result = _syncService.SyncGroup(id)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If
        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    ' sync
    <HttpPost>
    Public Function SyncGroups() As ActionResult
        Dim result = _syncService.SyncGroups()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If
        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpPost>
    Public Function SyncUser(id As Integer) As ActionResult
        Dim result = _syncService.SyncUser(id)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If
        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpPost>
    Public Function SyncUsers() As ActionResult
        Dim result = _syncService.SyncUsers()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If
        Return JsonNetResult.GetResult(New TaskStart(result.Data.TaskID))
    End Function

    <HttpDelete>
    Public Function DeleteDomain(ids As List(Of Guid), Optional confirmed As Boolean = False) As ActionResult
        ' The ids and the confirmed flag travel to the service together, and the service decides
        ' when to report SettingsInUse; this action only reacts to the error code it gets back.
        Dim request = New DeleteSettingsRequest(ids, confirmed)

        Dim result = _syncService.DeleteSettings(request)
        If result.HasError Then
            ' SettingsInUse is not raised. The caller gets requiresConfirmation instead and can
            ' resend with confirmed set to True. Every other error code is thrown.
            If result.Error.Code = ISyncService.Error.SettingsInUse Then

                Return JsonNet(New With {
                .requiresConfirmation = True
             })
            Else
                RuleViolationManager.Throw(result.Error)
            End If
        End If
        ' Reached when the service reports no error; unlike the sync actions, the success reply
        ' has no body.
        Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)


    End Function


End Class
