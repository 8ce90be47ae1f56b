Imports LorroZa.Client.Shared
Imports LorroZa.Web.Hub.Controllers
Imports LorroZa.Web.Manage.Controllers

''' <summary>
''' Invokes Manage and Hub controller actions through Host as a named user, and checks which users
''' and account states each action's filters let through and which exception they refuse the rest
''' with.
''' </summary>
Public Class AccessTests

    <Fact>
    Public Sub AManageActionIsRefusedToAUserWithoutTheAdministratorRole()
        ' The user is given only the Users role, so GetStatus must throw RoleRequiredException
        ' before it answers.
        Host.User("clerk", "Users")

        Assert.Throws(Of RoleRequiredException)(Sub() Host.Invoke(New MaintenanceController(), "GetStatus", "clerk"))
    End Sub

    ''' <summary>The action answers the scheduled start in UTC, in whatever zone the service gave it.</summary>
    <Fact>
    Public Sub AnAdministratorReachesTheManageAction()
        Host.User("admin", "Users", "Administrators")
        ' A Local kind makes the expected text depend on ToUniversalTime: in a UTC+1 zone, 10:30
        ' local is expected as "2031-03-04T09:30:00Z".
        Dim startAt As New Date(2031, 3, 4, 10, 30, 0, DateTimeKind.Local)
        Try
            MaintenanceService.StartAt = startAt
            Dim status = Host.Invoke(New MaintenanceController(), "GetStatus", "admin")

            ' The expected JSON is built from the same conversion with a literal Z and no
            ' fractional seconds, so the match does not depend on the machine's zone.
            Assert.Equal("{""StartAt"":""" & startAt.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss") & "Z""}", status)
        Finally
            ' StartAt is shared state, so it is cleared even when the assert fails; otherwise
            ' later tests would find a start already set.
            MaintenanceService.StartAt = Nothing
        End Try
    End Sub

    ''' <summary>An entity type's manage-entities right (131072) lets a user who is no administrator into the Manage area's privileged pages.</summary>
    <Fact>
    Public Sub AUserWithTheManagementRightReachesTheManageHome()
        Server.Init()
        ' An eight-hex-digit random suffix gives each run a user name that has not been persisted
        ' before in the shared database.
        Dim name = "keeper" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Host.User(name, "Users")
        ' The user and the entity type are created as admin inside one DataSession.
        Using Sydatra.Core.Security.CurrentUser.AsUser("admin")
            Using New Sydatra.Data.DataSession
                Dim keeper As New LorroZa.Core.Security.User(name) With {.LicenseType = LorroZa.Services.Security.UserLicenseType.Full}
                keeper.Persist()
                ' The type's custom ID is random for the same reason as the user name, and the
                ' right is granted to the new user alone.
                LorroZa.Core.EntityType.Create("test." & Guid.NewGuid().ToString("N"), "book", "Ledger").ACL.Add(keeper, 131072, 0)
            End Using
        End Using

        Assert.Contains(name, Host.Invoke(New LorroZa.Web.Manage.Controllers.HomeController(), "Menu", name))
    End Sub

End Class

Public Class HubUserTests

    <Theory>
    <InlineData("unapproved", GetType(AccountNotApprovedException))>
    <InlineData("disabled", GetType(AccountDisabledException))>
    <InlineData("locked", GetType(AccountLockedException))>
    <InlineData("unverified", GetType(AccountUnverifiedException))>
    <InlineData("unlicensed", GetType(AccountNotLicensedException))>
    Public Sub AHubActionIsRefusedToAnAccountThatIsNotInGoodStanding(name As String, refusal As Type)
        ' Host.User returns the user object, and each case below changes exactly one of its
        ' standing flags, so the exception shows which single check fired.
        Dim user = Host.User(name, "Users")
        Select Case name
            Case "unapproved" : user.IsApproved = False
            Case "disabled" : user.IsDisabled = True
            Case "locked" : user.IsLocked = True
            Case "unverified" : user.IsVerified = False
            Case "unlicensed" : user.LicenseType = LorroZa.Services.Security.UserLicenseType.Unlicensed
        End Select

        ' Record.Exception captures the failure and Assert.IsType then demands that exact type, so
        ' a derived or different refusal fails the case.
        Dim ex = Record.Exception(Sub() Host.Invoke(New SearchController(), "Query", name, New With {.term = "invoice"}))
        Assert.IsType(refusal, ex)
    End Sub

    <Fact>
    Public Sub WhileMaintenanceIsOnOnlyAdministratorsPassTheHubsFilters()
        Host.User("clerk", "Users")
        Host.User("admin", "Users", "Administrators")
        Try
            ' A start one minute in the past puts maintenance already on, and Refresh makes
            ' MaintenanceSettings.Current reread it before the calls.
            MaintenanceService.StartAt = Date.UtcNow.AddMinutes(-1)
            MaintenanceSettings.Current.Refresh()
            Assert.Throws(Of MaintenanceModeException)(Sub() Host.Invoke(New SearchController(), "Query", "clerk", New With {.term = "invoice"}))
            ' The administrator goes on to the licence check, which points administrators at the licences page.
            Dim ex = Assert.Throws(Of LicenseNotValidException)(Sub() Host.Invoke(New SearchController(), "Query", "admin", New With {.term = "invoice"}))
            Assert.Contains("href=""/manage/#/module/licenses""", ex.MessageData.Message)
        Finally
            ' Both the start and the refreshed settings are reset, so other tests do not run under
            ' maintenance.
            MaintenanceService.StartAt = Nothing
            MaintenanceSettings.Current.Refresh()
        End Try
    End Sub

End Class
