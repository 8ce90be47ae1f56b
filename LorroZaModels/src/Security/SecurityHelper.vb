' Checks the current user's rights on entities and entity types, throwing framework exceptions
' unless the caller passes safe as True. Entity checks first resolve the securable, using a file's
' parent in place of the file, and then test that entity's ACL. Type checks load the entity type
' and test its ACL. IsAccessible separately rejects inactive or recycled entities, and
' IsAuthorizedAndAccessible chains the authorization and status checks.
Imports LorroZa.Client.Shared
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security.Permissions
Imports Permissions = LorroZa.Services.Security.Permissions
Imports Sydatra.Core.Internals

Namespace Security
    Public Class SecurityHelper

#Region "current permissions"

        Public Shared ReadOnly Property HasFullControl As Boolean
            Get
                Return Core.Security.User.GetCurrentUser.HasFullControl
            End Get
        End Property

#End Region

#Region "check securable permission"

        ''' <summary>
        '''  Check to see if the user is authorized with max permissions for the given id.
        ''' </summary>
        Public Shared Function IsAuthorized(entityId As Integer, permission As Entity, Optional safe As Boolean = False) As Boolean
            ' A file id is checked against its parent's ACL, since GetSecurableEntity swaps in the
            ' parent.
            Dim entity = GetSecurableEntity(entityId)
            Return CheckPermission(entity, permission, safe)
        End Function

        ''' <summary>
        ''' An active status returns True. An inactive or recycle-bin status throws, passing the
        ''' lower-cased type name. Any other non-active status returns False without throwing.
        ''' </summary>
        Public Shared Function IsAccessible(entityId As Integer, Optional safe As Boolean = False) As Boolean

            ' check inactive status
            Dim entity = GetSecurableEntity(entityId)
            Dim isActive = entity.Status = EntityStatus.Active

            ' if entity is not active
            If Not isActive Then

                ' throw inactive exception
                If (entity.Status = EntityStatus.InactiveAdmin) OrElse (entity.Status = EntityStatus.InactiveUser) Then
                    Throw New ResourceInactiveException(entity.Type.Name.ToLower())
                End If

                ' throw recycle bin exception
                If (entity.Status = EntityStatus.RecycleBinAdmin) OrElse (entity.Status = EntityStatus.RecycleBinUser) Then
                    Throw New ResourceRecycleBinException(entity.Type.Name.ToLower())
                End If

            End If

            ' entity is active
            Return isActive

        End Function

        Public Shared Function IsAuthorizedAndAccessible(entityId As Integer, permission As Entity, Optional safe As Boolean = False) As Boolean
            ' AndAlso short-circuits, so the status check runs only after authorization succeeds.
            ' With safe False, a denied user gets the permission error before any status error.
            ' Each part loads the entity separately.
            Return IsAuthorized(entityId, permission, safe) AndAlso IsAccessible(entityId, safe)
        End Function

#End Region

#Region "check entity type permission"

        ''' <summary>
        '''  Check to see if the user is authorized with max permissions for the given entity type id.
        ''' </summary>
        Public Shared Function IsAuthorized(entityTypeId As Integer, permission As Permissions.EntityType, Optional safe As Boolean = False) As Boolean
            ' This overload is chosen by the permission's enum type. A missing entity type always
            ' throws ResourceNotFoundException, whatever safe is.
            Dim type = ElementBase(Of Core.EntityType, Integer).Load(entityTypeId)
            If type Is Nothing Then
                Throw New ResourceNotFoundException
            End If
            Return CheckPermission(type, permission, safe)
        End Function

#End Region

#Region "helper methods"

        ''' <summary>
        ''' Throws ResourceNotFoundException for an unknown id. For a file it returns the parent, so
        ''' the file's permissions are judged by the parent's ACL.
        ''' </summary>
        Public Shared Function GetSecurableEntity(entityId As Integer) As EntityBase

            ' lookup entity
            Dim entity = ElementBase(Of EntityBase, Integer).Load(entityId)

            ' throw standard error
            If entity Is Nothing Then
                Throw New ResourceNotFoundException
            End If

            ' if file, return parent
            If entity.Type.Id = File.GetEntityType.Id Then
                ' check permission on parent
                entity = entity.GetParent
            End If

            ' pass back securable
            Return entity

        End Function

#End Region

#Region "check permission"

        ''' <summary>
        ''' Looks up the permission's name only for the error message; if none is registered, that
        ''' name stays empty. When access is denied and safe is False, View raises
        ''' ResourceUnauthorizedException and any other permission raises ResourcePermissionDenied.
        ''' With safe True, the False result is returned instead.
        ''' </summary>
        Private Shared Function CheckPermission(target As EntityBase, permission As Entity, Optional safe As Boolean = False) As Boolean

            ' get permission name
            Dim permissionStr = String.Empty
            Dim permissionRef = Core.Security.Permission.GetPermission(ACLType.Entity, permission)
            If permissionRef IsNot Nothing Then
                permissionStr = permissionRef.Name
            End If

            ' check permission
            Dim result = target.ACL.HasPermissions(permission)

            ' if not authorized
            If Not result AndAlso Not safe Then

                ' throw view error
                If permission = Entity.View Then
                    Throw New ResourceUnauthorizedException
                Else
                    Throw New ResourcePermissionDenied(permissionStr)
                End If

            End If

            ' return result
            Return result

        End Function

        ''' <summary>
        ''' Applies the same rules as the entity overload, but to an entity type's ACL with
        ''' entity-type permissions.
        ''' </summary>
        Private Shared Function CheckPermission(targetType As Core.EntityType, permission As Permissions.EntityType, Optional safe As Boolean = False) As Boolean

            ' get permission name
            Dim permissionStr = String.Empty
            Dim permissionRef = Core.Security.Permission.GetPermission(ACLType.EntityType, permission)
            If permissionRef IsNot Nothing Then
                permissionStr = permissionRef.Name
            End If

            ' check permission
            Dim result = targetType.ACL.HasPermissions(permission)

            ' if not authorized
            If Not result AndAlso Not safe Then

                ' throw view error
                If permission = Permissions.EntityType.View Then
                    Throw New ResourceUnauthorizedException
                Else
                    Throw New ResourcePermissionDenied(permissionStr)
                End If

            End If

            ' return result
            Return result

        End Function

#End Region

    End Class
End Namespace
