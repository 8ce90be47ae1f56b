' Handles creating, loading, updating and deleting security groups. AddGroup and SaveGroup share
' ValidateName and ValidateDescription, and both check name uniqueness with Identity.Exists.
' SaveGroup applies membership additions and removals, and it calls ValidateAccess before changing
' the system administrators group. For that check, the current user's group IDs are fetched
' lazily, at most once per call. Deletion is handed off to DeleteGroupsTask, which returns a
' TaskDTO.
#Region "Imports"

Imports Sydatra.Server.Services
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports Sydatra.Services
Imports LorroZa.Services.Security
Imports Sydatra.Services.Tasks

#End Region

Namespace Services.Security

    ''' <summary>
    ''' Group service implementation.
    ''' </summary>
    Friend NotInheritable Class GroupService
        Inherits ServiceHost(Of IGroupService, GroupService)
        Implements IGroupService

#Region "IGroupService"

        <SessionOperation(CommitOnEntry:=True)>
        Friend Function AddGroup(grp As GroupDTO) As ServiceResponse(Of Integer?) Implements IGroupService.AddGroup

            ' Validation runs before the uniqueness check, so a blank or oversized name fails with
            ' a parameter error before any lookup happens.
            ValidateName(grp.Name)
            ValidateDescription(grp.Description)

            ' Uniqueness is checked through Identity.Exists, not against groups alone.
            If (Core.Security.Identity.Exists(grp.Name)) Then
                Throw New ServiceException(ErrorType.DUPLICATE, My.Resources.IDENTITY_NAME_NOT_UNIQUE, grp.Name)
            End If

            Dim g As New Core.Security.Group(grp.Name, grp.Description)
            ' Members are added only after Persist, and the Id returned below is read from this
            ' persisted entity.
            g.Persist()

            ' Add members to group
            If grp.UsersAdded IsNot Nothing AndAlso grp.UsersAdded.Count > 0 Then

                ' Unlike SaveGroup, this loop performs no ValidateAccess call and no UserCache
                ' invalidation.
                For Each memberID As Integer In grp.UsersAdded
                    g.Members.Add(memberID)
                Next

            End If

            Return New ServiceResponse(Of Integer?)(g.Id)

        End Function

        <SessionOperation>
        Friend Function LoadGroup(id As Integer) As ServiceResponse(Of GroupDTO) Implements IGroupService.LoadGroup

            Dim grp As Core.Security.Group = Core.Security.Group.Load(id)

            ' Load returns Nothing for an unknown id, which becomes a NOT_FOUND error tagged with
            ' that id.
            If grp Is Nothing Then
                Throw New ServiceException(ErrorType.NOT_FOUND, My.Resources.GROUP_NOT_FOUND).AddTag("ID", id)
            End If

            ' Flat copy of the group's properties; the DTO returned here carries no membership
            ' lists.
            Dim dto As New GroupDTO() With {
                                               .Id = grp.Id,
                                               .Name = grp.Name,
                                               .Description = grp.Description,
                                               .IsBuiltIn = grp.IsBuiltIn,
                                               .IsEveryone = grp.IsEveryone,
                                               .IsAdministrators = grp.IsAdministrators,
                                               .IsSystemAdministrators = grp.IsSystemAdministrators,
                                               .CreatedBy = grp.CreatedBy,
                                               .CreatedDate = grp.CreatedDate,
                                               .ChangedBy = grp.ChangedBy,
                                               .ChangedDate = grp.ChangedDate,
                                               .LastSync = grp.LastSync
                                           }


            Return New ServiceResponse(Of GroupDTO)(dto)

        End Function

        ''' <summary>
        ''' grp.Id must have a value, because Id.Value is read without a check. For built-in groups,
        ''' the incoming name and description are ignored without being validated.
        ''' </summary>
        <SessionOperation(CommitOnEntry:=True)>
        Friend Function SaveGroup(grp As GroupDTO) As ServiceResponse Implements IGroupService.SaveGroup

            'load group entity
            Dim g As Core.Security.Group = Core.Security.Group.Load(grp.Id.Value)

            If g Is Nothing Then
                Throw New ServiceException(ErrorType.NOT_FOUND, My.Resources.GROUP_NOT_FOUND).AddTag("ID", grp.Id.Value.ToString())
            End If

            'validate new group fields
            If Not g.IsBuiltIn Then

                ValidateName(grp.Name)
                ValidateDescription(grp.Description)

                ' The comparison ignores case, so a case-only rename such as "Sales" to "SALES"
                ' skips both the uniqueness check and the assignment, and the stored name stays as
                ' it was.
                If (Not grp.Name.Equals(g.Name, StringComparison.OrdinalIgnoreCase)) Then

                    If Core.Security.Identity.Exists(grp.Name) Then
                        Throw New ServiceException(ErrorType.DUPLICATE, My.Resources.IDENTITY_NAME_NOT_UNIQUE, grp.Name)
                    End If

                    'now save
                    g.Name = grp.Name

                End If

                ' Non-built-in groups always take the incoming description, including a null or
                ' blank one.
                g.Description = grp.Description

            End If

            'skipping the everyone group because there's nothing to save
            If g.IsEveryone Then
                ' For the Everyone group, UsersAdded and UsersRemoved are ignored, while name and
                ' description changes are already applied to g.
                Return ServiceResponse.OK
            End If

            ' The current user's group IDs are filled only when there is a membership change to
            ' check, and then shared by both the add and the remove paths.
            Dim savGroupIDs As HashSet(Of Integer) = Nothing

            'to save group membership, first check if added
            If grp.UsersAdded IsNot Nothing AndAlso grp.UsersAdded.Count > 0 Then

                If savGroupIDs Is Nothing Then

                    savGroupIDs = User.GetCurrentUser().GetGroupIDs()

                End If

                ' The access check runs once before any member is added, so a forbidden request
                ' adds nobody.
                ValidateAccess(g, savGroupIDs)

                For Each memberID As Integer In grp.UsersAdded
                    g.Members.Add(memberID)
                    ' Each affected user's cache entry is invalidated, so that user's group
                    ' memberships are re-read.
                    UserCache.Invalidate(memberID)
                Next

            End If

            'now check if any removed
            If grp.UsersRemoved IsNot Nothing AndAlso grp.UsersRemoved.Count > 0 Then

                If savGroupIDs Is Nothing Then
                    savGroupIDs = User.GetCurrentUser().GetGroupIDs()
                End If

                ' The access check runs at most once, and only when a removal targets a current
                ' member. Removing ids 5 and 9 when only 9 is a member checks access at 9, after
                ' the removal of 5 has already been attempted.
                Dim checkAccess As Boolean = True

                For Each memberID As Integer In grp.UsersRemoved

                    If checkAccess AndAlso g.Members.ContainsId(memberID) Then
                        ValidateAccess(g, savGroupIDs)
                        checkAccess = False
                    End If

                    ' Remove is called for every listed id, whether or not it is a member.
                    g.Members.Remove(memberID)
                    UserCache.Invalidate(memberID)

                Next

            End If

            Return ServiceResponse.OK

        End Function

        <ServiceOperation>
        Friend Function DeleteGroups(req As DeleteGroupsRequest) As ServiceResponse(Of TaskDTO) Implements IGroupService.DeleteGroups

            ' Deletion runs as a task, and the caller receives the TaskDTO rather than a result of
            ' the deletion.
            Dim t As TaskDTO = DeleteGroupsTask.Run(req)

            Return New ServiceResponse(Of TaskDTO)(t)

        End Function

#End Region

#Region "Private Shared"

        ''' <summary>
        ''' Only the system administrators group is restricted: editing it requires the caller's
        ''' group IDs to contain that group's ID, and every other group passes.
        ''' </summary>
        Private Shared Sub ValidateAccess(grp As Core.Security.Group, groupIDs As HashSet(Of Integer))

            'ensure user trying to save sys admin group is actually member of sys admins group
            If grp.IsSystemAdministrators Then
                If (Not groupIDs.Contains(Core.Security.Group.GetSystemAdministratorsID())) Then
                    Throw New ServiceException(ErrorType.FORBIDDEN, My.Resources.GROUP_OPERATION_NOT_ALLOWED, grp.Name)
                End If
            End If

        End Sub

        Private Shared Sub ValidateName(name As String)

            If String.IsNullOrWhiteSpace(name) Then
                Throw New ServiceException(ErrorType.INVALID_PARAMETER, My.Resources.GROUP_NAME_REQUIRED)
            End If

            ' Names of up to 255 characters are accepted, and 256 throws TOO_LONG.
            If name.Length > 255 Then
                Throw New ServiceException(ErrorType.TOO_LONG, My.Resources.GROUP_NAME_TOO_LONG, 255)
            End If

        End Sub

        Private Shared Sub ValidateDescription(desc As String)
            ' The description is optional: null or whitespace-only text passes at any length, and
            ' other text is limited to 1000 characters.
            If Not String.IsNullOrWhiteSpace(desc) Then
                If desc.Length > 1000 Then
                    Throw New ServiceException(ErrorType.TOO_LONG, My.Resources.GROUP_DESC_TOO_LONG, 1000)
                End If
            End If
        End Sub

#End Region

    End Class


End Namespace
