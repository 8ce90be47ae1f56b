Imports System.Threading
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Security
Imports PC = LorroZa.Core.Security

''' <summary>
''' Self-registration and group administration through the clients of LorroZaServices, on the installed database.
''' </summary>
Public Class SecurityServiceTests

    ''' <summary>
    ''' Runs before every test so that the service clients have a running server.
    ''' </summary>
    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub InApprovalModeARegisteredUserWaitsForApproval()
        ' A registration name with 8 hex digits of a GUID, so every run registers a new user.
        Dim name = "reg" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsSystem()
            Using New DataSession
                ' The registration mode is a system setting written in the database. The
                ' registration below is served under whatever mode is stored.
                SystemSetting.SetEnumValue("security.registration.mode", RegistrationMode.Approval)
            End Using

            Dim resp = New RegistrationServiceClient().RegisterUser(New RegisterDTO With {
                .Username = name, .Password = "Secret-Pass-1234", .Email = name & "@example.com", .FirstName = "Reg"})
            Assert.False(resp.HasError, resp.Error?.Message)

            Dim code As String
            Using New DataSession
                ' The new user is stored but not approved, and the approval code is kept in its
                ' properties.
                Dim user = PC.User.LoadByName(name)
                Assert.False(user.IsApproved)
                code = user.Properties.ApprovalCode
            End Using
            Assert.False(String.IsNullOrEmpty(code))

            ' The stored code is passed back to approve the user, and the reload then shows
            ' IsApproved set.
            Dim approved = New RegistrationServiceClient().ApproveUser(code)
            Assert.False(approved.HasError, approved.Error?.Message)
            Using New DataSession
                Assert.True(PC.User.LoadByName(name).IsApproved)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressAtADomainThatOnlyEndsLikeAWhitelistedOneIsRefused()
        Dim name = "dom" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using CurrentUser.AsSystem()
            Using New DataSession
                SystemSetting.SetEnumValue("security.registration.mode", RegistrationMode.Approval)
                SystemSetting.SetStringValue("security.email.domain.whitelist", "example.com")
            End Using
            Try
                Dim resp = New RegistrationServiceClient().RegisterUser(New RegisterDTO With {
                    .Username = name, .Password = "Secret-Pass-1234", .Email = name & "@myexample.com", .FirstName = "Dom"})
                Assert.True(resp.HasError)
                ' The error code is compared with the contract's EmailDomainNotAllowed value, cast
                ' to Integer.
                Assert.Equal(CInt(IRegistrationService.Error.EmailDomainNotAllowed), resp.Error.Code)
            Finally
                Using New DataSession
                    ' Setting the whitelist to Nothing inside Finally clears it even when an
                    ' assertion fails, so later registrations are not held to "example.com".
                    SystemSetting.SetStringValue("security.email.domain.whitelist", Nothing)
                End Using
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DeletingGroupsRemovesThemAndKeepsTheBuiltInOnes()
        Using CurrentUser.AsUser("admin")
            Dim added = New GroupServiceClient().AddGroup(New GroupDTO With {.Name = "grp" & Guid.NewGuid().ToString("N").Substring(0, 8)})
            Assert.False(added.HasError, added.Error?.Message)
            Dim everyone As Integer
            Using New DataSession
                ' The built-in Everyone group's ID is read so that it can be sent for deletion
                ' together with the new group.
                everyone = PC.Group.GetEveryone().Id
            End Using

            Dim req As New DeleteGroupsRequest
            req.GroupIDs.Add(added.Data.Value)
            ' Both groups go in one request. The task must delete one and decline the other.
            req.GroupIDs.Add(everyone)
            Dim id = New GroupServiceClient().DeleteGroups(req).Data.TaskID
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 15000))
            Dim status = ServiceTask.GetTask(id).GetTaskStatus()

            ' The task as a whole does not fail. It records at least one WARN message for the
            ' group it kept.
            Assert.False(status.Failed)
            Assert.True(status.Messages.Any(Function(m) m.Level = TaskMessageLevel.WARN))
            Assert.True(New GroupServiceClient().LoadGroup(added.Data.Value).HasError)
            Assert.False(New GroupServiceClient().LoadGroup(everyone).HasError)
        End Using
    End Sub

    ''' <summary>
    ''' An administrator who is not a system administrator may not add a user to System Administrators: the user service
    ''' answers its contract's OperationNotAllowed, which the user editor's membership maps.
    ''' </summary>
    <Fact>
    Public Sub OnlyASystemAdministratorAddsAUserToSystemAdministrators()
        Dim name = "adm" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim admins, sysAdmins As Integer
        Using New DataSession
            ' The group IDs are read before any user is set, since only the IDs are needed.
            admins = PC.Group.GetAdministratorsID()
            sysAdmins = PC.Group.GetSystemAdministratorsID()
        End Using
        Using CurrentUser.AsUser("admin")
            ' The admin adds a user who belongs to Administrators but not to System
            ' Administrators.
            Dim added = New UserServiceClient().AddUser(New UserDTO With {.Name = name, .Email = name & "@example.test", .GroupsAdded = New List(Of Integer) From {admins}})
            Assert.False(added.HasError, added.Error?.Message)
        End Using
        ' The rest of the test runs as the new user, who is an administrator but not a system
        ' administrator.
        Using CurrentUser.AsUser(name)
            Dim refused = New UserServiceClient().AddUser(New UserDTO With {.Name = name & "x", .Email = name & "x@example.test", .GroupsAdded = New List(Of Integer) From {sysAdmins}})
            ' The error code is cast to the contract's enum so that it can be compared with
            ' OperationNotAllowed.
            Assert.Equal(IUserService.Error.OperationNotAllowed, CType(refused.Error.Code, IUserService.Error))
        End Using
    End Sub

End Class
