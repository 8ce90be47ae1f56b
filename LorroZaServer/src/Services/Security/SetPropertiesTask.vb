' Applies bulk property changes (title, department, disabled flag, license type) to a list of
' users as a tracked task. Run passes the request as the RunTask state, and SetPropertiesProc
' casts it back. The whole batch runs in one CoreSession and one CoreTransaction. License changes
' are counted against the limit for the requested type, and users beyond that limit are left
' unchanged with a warning.
Imports Sydatra.Data
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports P = LorroZa.Core.Security
Imports PS = LorroZa.Services.Security

Namespace Services.Security
Friend NotInheritable Class SetPropertiesTask
    Inherits ServiceTask

    Private Sub New()
    End Sub

    Friend Shared Function Run(req As PS.SetPropertiesRequest) As TaskDTO
        Dim t As New SetPropertiesTask
        t.RunTask(AddressOf t.SetPropertiesProc, req)
        Return New TaskDTO(t.Id)
    End Function

    Protected Sub SetPropertiesProc(state As Object)

        Dim req = DirectCast(state, PS.SetPropertiesRequest)
        Using New CoreSession
            Using New CoreTransaction
                Me.SetProperties(req)
            End Using
        End Using
    End Sub

    Private Sub SetProperties(req As PS.SetPropertiesRequest)

        ' The extra step covers the license lookup, which the NextStep after it advances.
        AddSteps(req.UserIDs.Count + 1)

        Dim userMax As Long = 0
        Dim userLimit As Integer = 0
        Dim unlimited As Boolean = False
        ' userMax starts at the number of users already holding the license, and userLimit is the
        ' cap. For None both stay zero, because clearing a license needs no count.
        If req.LicenseType.HasValue Then
            If req.LicenseType.Value <> PS.UserLicenseType.None Then
                userMax = P.MaxUserValidator.GetLicensedUsers(req.LicenseType.Value)
                userLimit = P.MaxUserValidator.GetMaxUsers(req.LicenseType.Value)
                unlimited = P.MaxUserValidator.HasUnlimitedUsers(req.LicenseType.Value)
            End If
        End If
        Dim reachedMax As Boolean = False
        NextStep(1)

        For Each userID In req.UserIDs
            Dim user = P.User.Load(userID)
            ' Unknown IDs are skipped without a message but still advance a step.
            If user IsNot Nothing Then
                AddInfo("Updating {0} ...", user.DisplayName)
                SetAction("Updating {0} ...", user.DisplayName)
                ' A blank title or department leaves the current value, so this request cannot
                ' clear them.
                If Not String.IsNullOrWhiteSpace(req.Title) Then
                    user.Title = req.Title
                End If
                If Not String.IsNullOrWhiteSpace(req.Department) Then
                    user.Department = req.Department
                End If
                If req.IsDisabled.HasValue Then
                    user.IsDisabled = req.IsDisabled.Value
                End If
                If req.LicenseType.HasValue Then
                    If req.LicenseType.Value = PS.UserLicenseType.None Then
                        user.LicenseType = PS.UserLicenseType.None
                    ElseIf user.LicenseType <> req.LicenseType.Value Then
                        ' Users already holding the type use no license, and None is always
                        ' applied. For example, with 8 licensed, a limit of 10 and four users to
                        ' change, two are licensed (8 to 9 to 10) and the other two set
                        ' reachedMax.
                        If unlimited OrElse userMax < userLimit Then
                            user.LicenseType = req.LicenseType.Value
                            userMax += 1
                        Else
                            reachedMax = True
                        End If
                    End If
                End If
            End If
            NextStep(1)
        Next
        ' reachedMax is set only inside the LicenseType.HasValue branch, so reading Value here
        ' does not fail.
        If reachedMax Then
            If req.LicenseType.Value = PS.UserLicenseType.Read Then
                AddWarn("Exceeeded the available number of read-only licenses.")
            Else
                AddWarn("Exceeeded the available number of full licenses.")
            End If
            AddWarn("Not all users could be licensed.")
        End If
    End Sub

End Class
End Namespace
