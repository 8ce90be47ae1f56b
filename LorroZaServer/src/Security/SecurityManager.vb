' Defines the permission sets used by access control and exposes them to services. Init registers
' two lists. The entity list goes under both the Entity and Security ACL types, and the
' entity-type list adds bits for creating and managing entities. Each list pairs basic
' permissions, whose values are unions of granular bit flags, with the granular flags themselves.
' GetPermissions copies a registered list into transfer objects, and CheckReadOnly rejects users
' who hold read-only licenses.
Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports Sydatra.Data
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' Manages the security infrastructure.
    ''' </summary>
    Friend NotInheritable Class SecurityManager

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The data session lets the current user be loaded when no user is passed. The caller's
        ''' code becomes the service error code.
        ''' </summary>
        Friend Shared Sub CheckReadOnly(ByVal code As Integer, Optional ByVal usr As User = Nothing)
            Using New DataSession
                If usr Is Nothing Then usr = User.GetCurrentUser

                If usr.LicenseType = UserLicenseType.ReadOnly Then _
                    Throw New ServiceException(code, "User license is read only.")
            End Using
        End Sub

        ''' <summary>
        ''' Gets a permission collection for a specific ACL permission type.
        ''' </summary>
        Friend Shared Function GetPermissions(ByVal type As ACLType) As PermissionCollection
            Dim collection As New PermissionCollection

            For Each perm As Permission In Permission.GetPermissions(type)
                '   Use raw name.
                Dim dto As New PermissionDTO With _
                  {
                    .Name = perm.Name,
                    .Value = perm.Value,
                    .IsBasic = perm.IsBasic
                  }

                collection.Add(dto)
            Next

            Return collection
        End Function

        ''' <summary>
        ''' Initializes the security infrastructure.
        ''' </summary>
        Friend Shared Sub Init()
            RegisterEntity()
            RegisterEntityType()
        End Sub

        ''' <summary>
        ''' Registers entity permissions.
        ''' </summary>
        Private Shared Sub RegisterEntity()
            Dim list As New List(Of Permission)

            '   Basic permissions.
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_READ, 1, True))
            ' Basic values are unions of granular bits. Write 14 = 2+4+8 (edit form data, add
            ' files, add children), and Delete 112 = 16+32+64 (delete list item, delete file,
            ' replace file).
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_WRITE, 14, True))
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_DELETE, 112, True))
            ' Manage 512 is the execute-process bit alone. Admin 28672 = 4096+8192+16384 (change
            ' permissions, change status, move entity).
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_MANAGE, 512, True))
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_ADMIN, 28672, True))

            '   Granular permissions.
            list.Add(New Permission(My.Resources.PERMISSION_READ, 1, False))
            list.Add(New Permission(My.Resources.PERMISSION_EDIT_FORM_DATA, 2, False))
            list.Add(New Permission(My.Resources.PERMISSION_ADD_CHILDREN, 8, False))
            ' Add files is 4 and add children is 8, so these two are listed in reverse bit order.
            list.Add(New Permission(My.Resources.PERMISSION_ADD_FILES, 4, False))
            list.Add(New Permission(My.Resources.PERMISSION_DELETE_LIST_ITEM, 16, False))
            list.Add(New Permission(My.Resources.PERMISSION_DELETE_FILE, 32, False))
            list.Add(New Permission(My.Resources.PERMISSION_REPLACE_FILE, 64, False))
            list.Add(New Permission(My.Resources.PERMISSION_EXECUTE_PROCESS, 512, False))
            list.Add(New Permission(My.Resources.PERMISSION_CHANGE_PERMISSIONS, 4096, False))
            list.Add(New Permission(My.Resources.PERMISSION_CHANGE_STATUS, 8192, False))
            list.Add(New Permission(My.Resources.PERMISSION_MOVE_ENTITY, 16384, False))

            ' Registered under ACLType.Entity, and under ACLType.Security for an entity's security.
            Permission.Register(ACLType.Entity, list)
            ' Security receives the same permissions as Entity, so a mask means the same under
            ' either type.
            Permission.Register(ACLType.Security, list)
        End Sub

        ''' <summary>
        ''' Registers entity type permissions.
        ''' </summary>
        Private Shared Sub RegisterEntityType()
            Dim list As New List(Of Permission)

            '   Basic permissions.
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_READ, 1, True))
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_WRITE, 14, True))
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_DELETE, 112, True))
            ' Manage 66048 = 512+65536, adding create entity to execute process. Admin 159744 =
            ' 4096+8192+16384+131072, adding manage entities to the entity Admin bits.
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_MANAGE, 66048, True))
            list.Add(New Permission(My.Resources.BASIC_PERMISSION_ADMIN, 159744, True))

            '   Granular permissions.
            list.Add(New Permission(My.Resources.PERMISSION_READ, 1, False))
            list.Add(New Permission(My.Resources.PERMISSION_EDIT_FORM_DATA, 2, False))
            list.Add(New Permission(My.Resources.PERMISSION_ADD_CHILDREN, 8, False))
            list.Add(New Permission(My.Resources.PERMISSION_ADD_FILES, 4, False))
            list.Add(New Permission(My.Resources.PERMISSION_DELETE_LIST_ITEM, 16, False))
            list.Add(New Permission(My.Resources.PERMISSION_DELETE_FILE, 32, False))
            list.Add(New Permission(My.Resources.PERMISSION_REPLACE_FILE, 64, False))
            list.Add(New Permission(My.Resources.PERMISSION_CREATE_ENTITY, 65536, False))
            list.Add(New Permission(My.Resources.PERMISSION_EXECUTE_PROCESS, 512, False))
            list.Add(New Permission(My.Resources.PERMISSION_MANAGE_ENTITIES, 131072, False))
            list.Add(New Permission(My.Resources.PERMISSION_CHANGE_PERMISSIONS, 4096, False))
            list.Add(New Permission(My.Resources.PERMISSION_CHANGE_STATUS, 8192, False))
            list.Add(New Permission(My.Resources.PERMISSION_MOVE_ENTITY, 16384, False))

            ' Registered under EntityType only; Security takes the entity list registered above.
            Permission.Register(ACLType.EntityType, list)
        End Sub

    End Class

End Namespace
