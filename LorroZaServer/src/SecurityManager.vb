' Provides security helpers for the server: a read-only license check for users, a conversion of
' registered permissions into DTOs for services, and the startup registration of permission sets.
' InitSecurity registers two lists, one keyed by the Entity ACL type and one keyed by the
' EntityType ACL type. GetPermissions reads permissions back from the same registry for the ACL
' type it is given.
Imports Sydatra.Core
Imports Sydatra.Server.Services
Imports LorroZa.Services.Security
Imports Core = LorroZa.Core
Imports Security = LorroZa.Core.Security
Friend NotInheritable Class SecurityManager

    ''' <summary>
    ''' Throws a ServiceException carrying the caller's code when the user holds a read-only
    ''' license. When no user is passed, the current user is loaded inside a new session and
    ''' transaction. A user that is passed in is checked as given.
    ''' </summary>
    Friend Shared Sub CheckReadOnly(ByVal code As Integer, Optional ByVal user As Security.User = Nothing)
        Using New CoreSession()
            Using New CoreTransaction()
                user = If(user, Security.User.GetCurrentUser())
                If user.LicenseType = UserLicenseType.ReadOnly Then Throw New ServiceException(code, "User license is read only.")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each registered permission becomes a PermissionDTO with its name, value and IsBasic flag
    ''' copied, in the order the registry yields them.
    ''' </summary>
    Friend Shared Function GetPermissions(ByVal type As Security.ACLType) As PermissionCollection
        Dim coll As New PermissionCollection()

        For Each perm As Security.Permission In Security.Permission.GetPermissions(type)
            coll.Add(New PermissionDTO() With {.Name = perm.Name, .Value = perm.Value, .IsBasic = perm.IsBasic})
        Next
        Return coll
    End Function

    Friend Shared Sub InitSecurity()
        RegisterEntity()
        RegisterEntityType()
    End Sub

    Private Shared Sub RegisterEntity()
        ' The first five entries, flagged True, form the basic set, and the rest form the detailed
        ' set. Read appears in both, once with the basic read label and once with the detailed
        ' one. So one permission value carries two entries that differ only in label and flag.
        Dim perms As New List(Of Security.Permission) From {
            New Security.Permission(My.Resources.BASIC_PERMISSION_READ, Security.Permissions.Read, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_WRITE, Security.Permissions.Write, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_DELETE, Security.Permissions.Delete, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_MANAGE, Security.Permissions.Manage, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_ADMIN, Security.Permissions.Admin, True),
            New Security.Permission(My.Resources.PERMISSION_READ, Security.Permissions.Read, False),
            New Security.Permission(My.Resources.PERMISSION_EDIT_FORM_DATA, Security.Permissions.EditFormData, False),
            New Security.Permission(My.Resources.PERMISSION_ADD_CHILDREN, Security.Permissions.AddChildren, False),
            New Security.Permission(My.Resources.PERMISSION_ADD_FILES, Security.Permissions.AddFiles, False),
            New Security.Permission(My.Resources.PERMISSION_DELETE_LIST_ITEM, Security.Permissions.DeleteListItem, False),
            New Security.Permission(My.Resources.PERMISSION_DELETE_FILE, Security.Permissions.DeleteFile, False),
            New Security.Permission(My.Resources.PERMISSION_REPLACE_FILE, Security.Permissions.ReplaceFile, False),
            New Security.Permission(My.Resources.PERMISSION_EXECUTE_PROCESS, Security.Permissions.ExecuteProcess, False),
            New Security.Permission(My.Resources.PERMISSION_CHANGE_PERMISSIONS, Security.Permissions.ChangePermissions, False),
            New Security.Permission(My.Resources.PERMISSION_CHANGE_STATUS, Security.Permissions.ChangeStatus, False),
            New Security.Permission(My.Resources.PERMISSION_REPARENT_ENTITY, Security.Permissions.ReparentEntity, False)
        }

        ' The list is keyed by ACLType.Entity, the same kind of value GetPermissions receives.
        Security.Permission.Register(Security.ACLType.Entity, perms)
    End Sub

    Private Shared Sub RegisterEntityType()
        ' This list follows the Entity list but takes its values from EntityTypeAclPermissions,
        ' and adds the detailed CreateEntity and ManageEntities permissions. The five basic
        ' entries keep the same labels as for entities.
        Dim perms As New List(Of Security.Permission) From {
            New Security.Permission(My.Resources.BASIC_PERMISSION_READ, EntityTypeAclPermissions.Read, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_WRITE, EntityTypeAclPermissions.Write, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_DELETE, EntityTypeAclPermissions.Delete, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_MANAGE, EntityTypeAclPermissions.Manage, True),
            New Security.Permission(My.Resources.BASIC_PERMISSION_ADMIN, EntityTypeAclPermissions.Admin, True),
            New Security.Permission(My.Resources.PERMISSION_READ, EntityTypeAclPermissions.Read, False),
            New Security.Permission(My.Resources.PERMISSION_EDIT_FORM_DATA, EntityTypeAclPermissions.EditFormData, False),
            New Security.Permission(My.Resources.PERMISSION_ADD_CHILDREN, EntityTypeAclPermissions.AddChildren, False),
            New Security.Permission(My.Resources.PERMISSION_ADD_FILES, EntityTypeAclPermissions.AddFiles, False),
            New Security.Permission(My.Resources.PERMISSION_DELETE_LIST_ITEM, EntityTypeAclPermissions.DeleteListItem, False),
            New Security.Permission(My.Resources.PERMISSION_DELETE_FILE, EntityTypeAclPermissions.DeleteFile, False),
            New Security.Permission(My.Resources.PERMISSION_REPLACE_FILE, EntityTypeAclPermissions.ReplaceFile, False),
            New Security.Permission(My.Resources.PERMISSION_CREATE_ENTITY, EntityTypeAclPermissions.CreateEntity, False),
            New Security.Permission(My.Resources.PERMISSION_EXECUTE_PROCESS, EntityTypeAclPermissions.ExecuteProcess, False),
            New Security.Permission(My.Resources.PERMISSION_MANAGE_ENTITIES, EntityTypeAclPermissions.ManageEntities, False),
            New Security.Permission(My.Resources.PERMISSION_CHANGE_PERMISSIONS, EntityTypeAclPermissions.ChangePermissions, False),
            New Security.Permission(My.Resources.PERMISSION_CHANGE_STATUS, EntityTypeAclPermissions.ChangeStatus, False),
            New Security.Permission(My.Resources.PERMISSION_REPARENT_ENTITY, EntityTypeAclPermissions.ReparentEntity, False)
        }

        ' The list is kept apart from the Entity list by its ACL type key.
        Security.Permission.Register(Security.ACLType.EntityType, perms)
    End Sub
End Class
