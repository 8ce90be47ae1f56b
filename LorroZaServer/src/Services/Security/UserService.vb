' Runs the server-side user account operations: creating, loading and updating users, starting
' bulk delete and property-change tasks, reporting login statistics, and changing the current
' user's email. AddUser and SaveUser follow the same path. They check license capacity, validate
' the DTO, copy its fields onto a User entity, then apply group membership changes, each one
' checked against the caller's own group IDs. Both load operations map entities to DTOs through
' Convert. GetUser turns a missing ID into a NotFound ServiceException. Bulk work is handed to
' task classes, and the caller gets back a TaskDTO rather than a finished result.
Imports System.Diagnostics.CodeAnalysis
Imports Sydatra.Core.Licensing
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Security
Imports LorroZa.Server.Security
Imports LorroZa.Services.Security
Imports PiCore = LorroZa.Core.Rules

Namespace Services.Security
''' <summary>
''' Each public operation implements one IUserService member and wraps its result in a
''' ServiceResponse. Failures surface as thrown LicenseException or ServiceException values.
''' </summary>
Friend NotInheritable Class UserService
    Inherits ServiceHost(Of IUserService, UserService)
    Implements IUserService

    <SuppressMessage("Microsoft.Design", "CA1006")>
    <SessionOperation(CommitOnEntry:=True)>
    Friend Function AddUser(src As UserDTO) As ServiceResponse(Of Integer?) Implements IUserService.AddUser
        'Validate the max
        If Not MaxUserValidator.CanAdd(src.LicenseType) Then
            ' The license error message is chosen by the requested type, so a read-only request
            ' that is over the limit reports the read-only message.
            If src.LicenseType = UserLicenseType.ReadOnly Then
                Throw New LicenseException(My.Resources.USER_MAX_USERS_EXCEEDED_READONLY)
            Else
                Throw New LicenseException(My.Resources.USER_MAX_USERS_EXCEEDED_FULL)
            End If
        End If

        'Validate the input
        UserValidator.Validate(src, True, True)

        'Create the user
        Dim usr As User = New User(src.Name, Nothing)
        usr.Description = src.Description
        usr.Email = src.Email
        usr.FirstName = src.FirstName
        usr.LastName = src.LastName
        usr.Title = src.Title
        usr.Department = src.Department
        usr.LicenseType = src.LicenseType
        ' The user is persisted before any group membership is added, and its Id is what the
        ' response returns.
        usr.Persist()

        'Join any groups
        If src.GroupsAdded IsNot Nothing AndAlso src.GroupsAdded.Count > 0 Then
            ' The caller's group IDs are fetched once and reused for every access check. Group IDs
            ' that fail to load are skipped silently.
            Dim groupIDs As HashSet(Of Integer) = User.GetCurrentUser.GetGroupIDs
            For Each groupID As Integer In src.GroupsAdded
                Dim grp As Group = Group.Load(groupID)
                If grp IsNot Nothing Then
                    UserValidator.ValidateAccess(grp, groupIDs)
                    grp.Members.Add(usr)
                End If
            Next
        End If

        ' Under local authentication a new account must change its password, and the
        ' account-created message is sent.
        If SecuritySettings.IsLocalAuth Then
            usr.IsPasswordChangeRequired = True
            AccountCreatedMessage.Send(usr)
        End If

        Return New ServiceResponse(Of Integer?)(usr.Id)
    End Function

    ''' <summary>
    ''' Deletion runs as a task, and the caller receives the TaskDTO describing it.
    ''' </summary>
    <ServiceOperation>
    Friend Function DeleteUsers(req As DeleteUsersRequest) As ServiceResponse(Of TaskDTO) Implements IUserService.DeleteUsers
        Dim tkDTO As TaskDTO = DeleteUsersTask.Run(req)
        Return New ServiceResponse(Of TaskDTO)(tkDTO)
    End Function

    <SessionOperation(CommitOnEntry:=True)>
    Friend Function LoadUser(id As Integer) As ServiceResponse(Of UserDTO) Implements IUserService.LoadUser
        ' GetUser throws NotFound, so Convert never receives Nothing here.
        Dim usr As UserDTO = Convert(GetUser(id))
        Return New ServiceResponse(Of UserDTO)(usr)
    End Function

    <SessionOperation(CommitOnEntry:=True)>
    Friend Function LoadUserByName(name As String) As ServiceResponse(Of UserDTO) Implements IUserService.LoadUserByName
        Dim usr As User = User.LoadByName(name)
        If usr Is Nothing Then
            Throw New ServiceException(PiCore.ErrorType.NotFound, My.Resources.USER_ACCOUNT_NOT_FOUND).AddTag("Name", name)
        End If
        Dim result As UserDTO = Convert(usr)
        Return New ServiceResponse(Of UserDTO)(result)
    End Function

    <SessionOperation(CommitOnEntry:=True)>
    Friend Function SaveUser(src As UserDTO) As ServiceResponse Implements IUserService.SaveUser
        ' Reading Id.Value throws InvalidOperationException when the DTO has no Id.
        Dim usr As User = GetUser(src.Id.Value)

        'Validate the max
        If src.LicenseType <> usr.LicenseType Then
            ' Capacity is checked only when the license type changes. Saving a Full user as Full
            ' again never counts against the limit.
            If Not MaxUserValidator.CanAdd(src.LicenseType) Then
                If src.LicenseType = UserLicenseType.ReadOnly Then
                    Throw New LicenseException(My.Resources.USER_MAX_USERS_EXCEEDED_READONLY)
                Else
                    Throw New LicenseException(My.Resources.USER_MAX_USERS_EXCEEDED_FULL)
                End If
            End If
        End If

        UserValidator.Validate(src, False, False)

        'Check for a name change
        If Not String.Equals(src.Name, usr.Name, StringComparison.OrdinalIgnoreCase) Then
            ' Names are compared case-insensitively, so changing "Admin" to "admin" skips this
            ' block and the stored name stays as it was. The current user may not rename their own
            ' account.
            If usr.IsCurrent Then
                Throw New ServiceException(PiCore.ErrorType.AccessDenied, My.Resources.USER_RENAME_NOT_ALLOWED)
            End If
            If Identity.Exists(src.Name) Then
                Throw New ServiceException(PiCore.ErrorType.Duplicate, My.Resources.IDENTITY_NAME_NOT_UNIQUE, src.Name)
            End If
            ' The rename is keyed by the old name, so it must happen before usr.Name is
            ' overwritten.
            User.Rename(usr.Name, src.Name)
            usr.Name = src.Name
        End If

        'Other property changes - check uniqueness and if sending a verification email necessary
        Dim sendVerify As Boolean = False
        ' A changed email must be unique. Verification is resent only to accounts that have never
        ' logged in.
        If Not String.Equals(src.Email, usr.Email, StringComparison.OrdinalIgnoreCase) Then
            If User.ExistsByEmail(src.Email) Then
                Throw New ServiceException(PiCore.ErrorType.NotUnique, My.Resources.USER_EMAIL_NOT_UNIQUE, src.Email)
            End If
            usr.Email = src.Email
            sendVerify = Not usr.LastLogin.HasValue
        End If
        Dim clearLoginsByDept As Boolean = False
        ' A department change is noted here and acted on after saving, by clearing the cached
        ' per-department login figures.
        If Not String.Equals(src.Department, usr.Department, StringComparison.OrdinalIgnoreCase) Then
            clearLoginsByDept = True
        End If
        usr.Description = src.Description
        usr.FirstName = src.FirstName
        usr.LastName = src.LastName
        usr.Title = src.Title
        usr.Department = src.Department
        usr.IsDisabled = src.IsDisabled
        usr.LicenseType = src.LicenseType

        'Approve the account
        If src.IsApproved AndAlso Not usr.IsApproved Then
            ' Approval only moves one way. If src.IsApproved is False for an approved user, this
            ' block is skipped and the user stays approved.
            usr.IsApproved = src.IsApproved
            usr.Properties.ClearApprovalCode()
            AccountApprovedMessage.Send(usr)
        End If

        'Send the account created (verification) email
        If sendVerify AndAlso SecuritySettings.IsLocalAuth Then
            ' The account-created mail is sent only when the email changed, the account has never
            ' logged in, and local authentication is in use.
            AccountCreatedMessage.Send(usr)

        End If

        ' groupIDs is loaded lazily by either loop. If it is non-Nothing afterwards, membership
        ' was touched, and that drives the cache invalidation below.
        Dim groupIDs As HashSet(Of Integer) = Nothing

        ' With GroupsAdded set to Nothing, "?.Count > 0" gives Nothing, which If treats as False.
        If src.GroupsAdded?.Count > 0 Then
            If groupIDs Is Nothing Then
                groupIDs = User.GetCurrentUser.GetGroupIDs
            End If
            For Each groupID As Integer In src.GroupsAdded
                Dim grp As Group = Group.Load(groupID)
                If grp IsNot Nothing Then
                    ' Access is checked only when the user is not already a member. Members.Add is
                    ' still called either way.
                    If Not grp.Contains(usr) Then
                        UserValidator.ValidateAccess(grp, groupIDs)
                    End If
                    grp.Members.Add(usr)
                End If
            Next
        End If

        If src.GroupsRemoved?.Count > 0 Then
            If groupIDs Is Nothing Then
                groupIDs = User.GetCurrentUser.GetGroupIDs
            End If
            For Each groupID As Integer In src.GroupsRemoved
                Dim grp As Group = Group.Load(groupID)
                If grp IsNot Nothing Then
                    ' Removal is access-checked only when the user is actually in the group.
                    If grp.Contains(usr) Then
                        UserValidator.ValidateAccess(grp, groupIDs)
                    End If
                    grp.Members.Remove(usr.Id)
                End If
            Next
        End If

        If groupIDs IsNot Nothing Then
            ' The user cache is invalidated whenever either list was non-empty, even if none of
            ' its groups loaded.
            UserCache.Invalidate(usr.Id)
        End If

        If clearLoginsByDept Then
            UserQueriesCache.Instance.ClearLoginsByDeparatment()
        End If
        Return ServiceResponse.OK

    End Function

    <ServiceOperation>
    Friend Function SetProperties(req As SetPropertiesRequest) As ServiceResponse(Of TaskDTO) Implements IUserService.SetProperties
        Dim tkDTO As TaskDTO = SetPropertiesTask.Run(req)
        Return New ServiceResponse(Of TaskDTO)(tkDTO)
    End Function


#Disable Warning CA1506 ' Avoid excessive class coupling
    ''' <summary>
    ''' Missing values default to the current time and 12 months. The start is the cutoff moved back
    ''' Months - 1 months, so Months = 12 starts 11 months before the cutoff, and Months = 1 starts
    ''' at the cutoff itself.
    ''' </summary>
    <SessionOperation>
    Friend Function GetUserLogins(req As UserLoginsRequest) As ServiceResponse(Of UserLoginsCollection) Implements IUserService.GetUserLogins
        'Get the cutoff
        If Not req.Cutoff.HasValue Then
            req.Cutoff = Date.Now
        End If
        If Not req.Months.HasValue Then
            req.Months = 12
        End If
        Dim cutoff As Date = req.Cutoff.Value
        Dim startDate As Date = cutoff.AddMonths(1 - req.Months.Value)

        Dim collection As UserLoginsCollection
        ' The department view takes precedence and ignores both UserIDs and Months. A non-empty
        ' UserIDs list narrows the query, and otherwise all users are queried.
        If req.ByDepartment Then
            collection = UserQueriesCache.Instance.GetLoginsByDepartment(startDate, req.Cutoff.Value)
        ElseIf req.UserIDs?.Count > 0 Then
            collection = UserQueriesCache.Instance.GetLogins(startDate, req.Cutoff.Value, req.Months.Value, req.UserIDs)
        Else
            collection = UserQueriesCache.Instance.GetLogins(startDate, req.Cutoff.Value, req.Months.Value)
        End If
        Return New ServiceResponse(Of UserLoginsCollection)(collection)
    End Function
#Enable Warning CA1506 ' Avoid excessive class coupling

    <SuppressMessage("Microsoft.Design", "CA1006")>
    <SuppressMessage("Microsoft.Design", "CA1026")>
    <SuppressMessage("Microsoft.Usage", "CA2214")>
    <SessionOperation>
    Friend Function ChangeEmailAddress(email As String) As ServiceResponse Implements IUserService.ChangeEmailAddress

        ' The operation acts only on the session's current user and never takes a user ID.
        SecuritySettings.CheckLocalAuth()

        'Get the user and make sure they aren't verified
        Dim usr As User = User.GetCurrentUser
        usr.IsVerified = False
        ' The new address is validated and held in UnverifiedEmail. Email itself is left
        ' unchanged, and the account is marked unverified until the code sent by
        ' VerificationMessage is used.
        usr.Properties.UnverifiedEmail = UserValidator.ValidateEmail(email, True)
        usr.Properties.SetVerificationCode()
        VerificationMessage.Send(usr)
        Return ServiceResponse.OK

    End Function

    ''' <summary>
    ''' Convert is a flat field copy, except that roles are wrapped in a new RoleCollection built
    ''' from GetRoles. It is Shared so it can be called without a service instance.
    ''' </summary>
    Friend Shared Function Convert(src As User) As UserDTO
        Return New UserDTO() With {
            .Id = src.Id,
            .Name = src.Name,
            .Email = src.Email,
            .Description = src.Description,
            .DisplayName = src.DisplayName,
            .FirstName = src.FirstName,
            .LastName = src.LastName,
            .Title = src.Title,
            .Department = src.Department,
            .IsBuiltIn = src.IsBuiltIn,
            .IsDisabled = src.IsDisabled,
            .IsLocked = src.IsLocked,
            .IsApproved = src.IsApproved,
            .IsVerified = src.IsVerified,
            .IsPasswordChangeRequired = src.IsPasswordChangeRequired,
            .LastLogin = src.LastLogin,
            .LastSync = src.LastSync,
            .LicenseType = src.LicenseType,
            .Roles = New RoleCollection(src.GetRoles),
            .CreatedBy = src.CreatedBy,
            .CreatedDate = src.CreatedDate,
            .ChangedBy = src.ChangedBy,
            .ChangedDate = src.ChangedDate
        }

    End Function

    ''' <summary>
    ''' GetUser never returns Nothing; a missing user throws NotFound tagged with the requested ID.
    ''' </summary>
    Private Shared Function GetUser(userID As Integer) As User
        Dim result As User = User.Load(userID)
        If result Is Nothing Then
            Throw New ServiceException(PiCore.ErrorType.NotFound, My.Resources.USER_ACCOUNT_NOT_FOUND).AddTag("ID", userID)
        End If
        Return result
    End Function

End Class
End Namespace
