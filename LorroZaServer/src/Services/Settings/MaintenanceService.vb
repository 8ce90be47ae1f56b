' Exposes the maintenance-mode settings as session operations: scheduling or clearing the start
' time, setting the message, and managing the list of extra users allowed in. Each operation loads
' MaintenanceSettings fresh, changes one part and saves the whole object, so no in-memory state is
' shared between calls. GetSettings also cleans the stored user list as a side effect.
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Settings

Namespace Services.Settings

    Friend NotInheritable Class MaintenanceService
        Inherits ServiceHost(Of IMaintenanceService, MaintenanceService)
        Implements IMaintenanceService

        <SessionOperation()>
        Friend Function AddUsers(ByVal userIDs As IntegerCollection) As ServiceResponse Implements IMaintenanceService.AddUsers

            Dim settings = MaintenanceSettings.Load
            ' UnionWith makes adding an ID that is already listed a no-op, so repeated calls leave
            ' the list unchanged.
            settings.Users.UnionWith(userIDs)
            settings.Save

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function Disable() As ServiceResponse Implements IMaintenanceService.Disable

            Dim settings = MaintenanceSettings.Load
            ' An empty StartAt is how this service represents maintenance being off; the message
            ' and user list stay stored.
            settings.StartAt = Nothing
            settings.Save

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function GetSettings() As ServiceResponse(Of MaintenaceSettingsDTO) Implements IMaintenanceService.GetSettings

            Dim settings = MaintenanceSettings.Load
            Dim dto As New MaintenaceSettingsDTO

            If settings.StartAt.HasValue Then dto.StartAt = settings.StartAt.Value
            dto.Message = settings.Message
            dto.DefaultMessage = My.Resources.MAINTENANCE_MESSAGE_DEFAULT

            Dim allowedIDs As New MaintenanceSettings.UserIDs

            ' Administrators are always listed first and flagged, and their IDs are collected so
            ' they are not added a second time below.
            For Each u In User.GetAdmins
                allowedIDs.Add(u.Id)
                dto.Users.Add(New AllowedUserDTO() With {.ID = u.Id,
                                                         .Name = u.Name,
                                                         .DisplayName = u.DisplayName,
                                                         .IsAdministrator = True})
            Next

            ' A stored ID is kept only if User.GetUsers returns it and it is not an administrator.
            ' For example, stored {3, 7, 9}, with 3 an administrator and no user returned for 9,
            ' gives validatedIDs {7}. Except leaves {3, 9}, so {7} is saved back.
            If settings.Users.Count > 0 Then
                Dim validatedIDs As New MaintenanceSettings.UserIDs
                For Each u In User.GetUsers(settings.Users)
                    If Not (allowedIDs.Contains(u.Id)) Then
                        dto.Users.Add(New AllowedUserDTO() With {.ID = u.Id,
                                                                 .Name = u.Name,
                                                                 .DisplayName = u.DisplayName})
                        validatedIDs.Add(u.Id)
                    End If
                Next

                If settings.Users.Except(validatedIDs).Any Then
                    settings.Users = validatedIDs
                    settings.Save()
                End If
            End If

            Return New ServiceResponse(Of MaintenaceSettingsDTO)(dto)
        End Function

        <SessionOperation()>
        Friend Function RemoveUsers(ByVal userIDs As IntegerCollection) As ServiceResponse Implements IMaintenanceService.RemoveUsers

            Dim settings = MaintenanceSettings.Load
            ' ExceptWith ignores IDs that are not in the list.
            settings.Users.ExceptWith(userIDs)
            settings.Save

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function Schedule(ByVal req As ScheduleRequest) As ServiceResponse Implements IMaintenanceService.Schedule

            Dim settings = MaintenanceSettings.Load
            If req.StartAt.HasValue Then
                settings.StartAt = req.StartAt.Value
            Else
                settings.StartAt = Date.Now
            End If

            settings.Save()

            Return ServiceResponse.OK
        End Function

        <SessionOperation()>
        Friend Function SetMessage(ByVal message As String) As ServiceResponse Implements IMaintenanceService.SetMessage

            Dim settings = MaintenanceSettings.Load
            ' Blank messages are stored as Nothing; GetSettings returns DefaultMessage alongside,
            ' so a client can show it instead.
            If String.IsNullOrWhiteSpace(message) Then
                message = Nothing
            End If
            settings.Message = message
            settings.Save()

            Return ServiceResponse.OK
        End Function

    End Class

End Namespace
