' Edits an entity type's security settings: whether it is securable, whether parent security is
' copied, its ACL entries, and the creator's allow and deny values. Unlike FeatureAcl, it loads
' outside dialogs and is held back only for built-in types. Populate reads these settings from the
' target and Save writes them back. GetClientInitData sends the entries, the creator values and a
' permission list fetched from the entity service.
Imports Sydatra
Imports Sydatra.Core.Internals
Imports LorroZa.Models.Common
Imports LorroZa.Models.Security
Imports LorroZa.Services.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Core.Canvas

Namespace EntityTypes
    Public Class FeatureAclCompact
        Inherits Feature(Of EntityType)

        ''' <summary>
        ''' The service client is created for each instance and is used only to fetch the permission
        ''' list.
        ''' </summary>
        Dim _entityService As IEntityService = New EntityServiceClient()

        Public Property ACL As AclModel

        Public Property IsSecurable As Boolean

        Public Property IsCreatorACEAdded As Boolean

        Public Property GrantCreatorFullControl As Boolean

        Public Property InheritParentACL As Boolean

        Public Property CreatorAllowed As Integer

        Public Property CreatorDenied As Integer

        Public Property PermissionsList As LorroZa.Services.Security.PermissionCollection

        Public Overrides Sub Populate()
            ACL = New AclModel(Target)
            IsSecurable = Target.IsSecurable
            InheritParentACL = Target.IsParentSecurityCopied
            CreatorAllowed = Target.CreatorAllowed
            CreatorDenied = Target.CreatorDenied
        End Sub

        Public Overrides Sub Save()
            Dim identityAces As New ACL()
            ' All entries are resolved to identities before any target property is assigned.
            For Each ace In ACL.Aces
                identityAces.Add(Identity.Load(ace.id), ace.allow, ace.deny)
            Next ace
            Target.IsSecurable = Me.IsSecurable
            Target.IsParentSecurityCopied = Me.InheritParentACL
            Target.ACL.Update(identityAces)
            Target.CreatorAllowed = CreatorAllowed
            Target.CreatorDenied = CreatorDenied
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Do not show for built-in entity types.
            Return Not Target.IsBuiltIn
        End Function

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Dim data = New Dictionary(Of String, Object)()
            data("entityTypeId") = Target.Id
            data("aceData") = ACL.Aces
            data("creator") = New Dictionary(Of String, Object) From {{"allow", CreatorAllowed}, {"deny", CreatorDenied}}
            data("aceData") = ACL.Aces
            AddPermissionsList(data)
            Return data
        End Function

        Private Sub AddPermissionsList(dictionary As Dictionary(Of String, Object))

            ' The value is a JSON string, so the client gets text instead of a nested object. On a
            ' service error it is the empty array "[]".
            Dim responsePermissionsList = _entityService.ListPermissions()
            Dim permissionsList = "[]"
            If Not responsePermissionsList.HasError Then
                permissionsList = Sydatra.Client.Serialization.JsonNet.Encode(responsePermissionsList.Data)
            End If

            dictionary("permissionsList") = permissionsList
        End Sub

    End Class
End Namespace
