' Builds access-list DTOs for entities and entity types, and turns them into a per-permission
' allowed, denied or inherited report. GetEffectiveACL merges an entity's inherited and explicit
' entries. GetEffectiveACEs picks the entries that apply to one identity, and
' GetEffectivePermissions evaluates them, so each method's output is the next one's input.
' GetSecurity builds the editor view through the private GetACL overloads. SetSecurity writes a
' DTO back, and on creation may replace it with the type template from GetACL(EntityType, parent).
' The Convert overloads set and then read the Inherited values that mark an entry as unchanged
' from what it inherits.
Imports Sydatra
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Server.Security
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Security

Namespace Services.Entities

    Friend NotInheritable Class EntitySecurity

#Region "Internal Methods"

        ''' <summary>
        '''  Returns an ACL_DTO that represents the inherited+explicit security for the object.
        ''' </summary>
        ''' <param name="ent">The entity.</param>
        ''' <returns>Returns the effective ACL DTO for the object.</returns>
        Friend Shared Function GetEffectiveACL(ent As EntityBase) As ACL_DTO
            ' Keyed by identity ID, so an explicit entry for an identity replaces its inherited
            ' entry instead of adding a second row.
            Dim aceMap As New Dictionary(Of Integer, ACE_DTO)()
            For Each ace As ACE In ent.ACL.InheritedACL.GetACEs()
                ' Passing the ACE as its own inherited source makes Inherited equal its own
                ' values, so these rows are later reported as inherited.
                aceMap(ace.Identity.Id) = Convert(ace, ace)
            Next
            If ent.Type.IsSecurable Then
                For Each ace As ACE In ent.ACL.GetACEs()
                    ' The explicit entry is paired with the inherited ACE for the same identity,
                    ' which lets Convert record what the identity would get without the explicit
                    ' entry.
                    Dim inherited As ACE = ent.ACL.InheritedACL.GetACE(ace.Identity)
                    aceMap(ace.Identity.Id) = Convert(ace, inherited)
                Next
            End If

            Dim ret As New ACL_DTO() With {
                .Type = LorroZa.Services.Security.ACL_Type.Security,
                .ACEs = New LorroZa.Services.Security.ACE_Collection()}

            ' The ACL order follows the dictionary's enumeration, not identity names.
            For Each ace As ACE_DTO In aceMap.Values
                ret.ACEs.Add(ace)
            Next

            Return ret
        End Function

        ''' <summary>
        '''  Returns the ACE_DTO list that applies to the identity: an administrators entry when the
        ''' user is an administrator, else the entry assigned to the user, else the entries assigned
        ''' to the groups that the identity is a member of, ordered by identity name.
        ''' </summary>
        ''' <param name="ident">The identity.</param>
        ''' <param name="acl">The ACL.</param>
        ''' <returns>Returns the effective ACE list for the object.</returns>
        Friend Shared Function GetEffectiveACEs(ident As Identity, acl As LorroZa.Services.Security.ACL_DTO) As List(Of ACE_DTO)
            ' If two entries share an identity ID, the last one in the collection wins.
            Dim aceMap As Dictionary(Of Integer, ACE_DTO) = New Dictionary(Of Integer, ACE_DTO)()
            For Each dto As ACE_DTO In acl.ACEs
                aceMap(dto.IdentityID) = dto
            Next

            Dim ret As New List(Of ACE_DTO)()

            Dim groupIDs As HashSet(Of Integer) = ident.GetGroupIDs()

            If ident.IsUser Then
                Dim usr As User = DirectCast(ident, User)
                ' An administrator gets one synthetic Administrators entry and the ACL is ignored.
                ' Allowed = -1 has every bit set, so every expanded permission tests as allowed.
                If usr.IsAdmin(groupIDs) Then
                    Dim dto As New ACE_DTO With {
                        .IdentityID = Group.GetAdministratorsID(),
                        .IdentityName = Group.GetAdministrators().DisplayName,
                        .Allowed = -1,
                        .Denied = 0}
                    ret.Add(dto)
                ElseIf aceMap.ContainsKey(usr.Id) Then
                    ret.Add(aceMap(usr.Id))
                End If
            End If

            ' This runs for groups, for users with no entry of their own, and for admins only if
            ' the Administrators entry was not added.
            If ret.Count = 0 Then
                For Each dto As ACE_DTO In (From a As ACE_DTO In aceMap.Values Order By a.IdentityName)
                    If groupIDs.Contains(dto.IdentityID) Then
                        ret.Add(dto)
                    End If
                Next
            End If

            Return ret
        End Function

        Friend Shared Function GetEffectivePermissions(aces As List(Of ACE_DTO)) As EffectivePermissions
            Dim ret As New EffectivePermissions()
            Dim basicPerms As New List(Of Permission)(Permission.GetBasicPermissions(ACLType.Security))
            ' Records which identity IDs belong to users, loading each identity once, so each
            ' PermissionSource can be flagged without reloading it per permission.
            Dim isUserMap As New Dictionary(Of Integer, Boolean)()
            For Each dto As ACE_DTO In aces
                Dim ident As Identity = Identity.Load(dto.IdentityID)
                If ident IsNot Nothing AndAlso ident.IsUser Then
                    isUserMap(ident.Id) = True
                End If
            Next

            For Each exPerm As Permission In Permission.GetExpandedPermissions(ACLType.Security)
                Dim allowed As New List(Of ACE_DTO)()
                Dim denied As New List(Of ACE_DTO)()
                Dim inherited As New List(Of ACE_DTO)()
                For Each ace As ACE_DTO In aces
                    ' A deny is checked before an allow, so deny wins. For example, with
                    ' exPerm.Value = 4, Allowed = 6 and Denied = 4, the entry goes to denied. All
                    ' bits of the value must be set for a match.
                    If (ace.Denied And exPerm.Value) = exPerm.Value Then
                        denied.Add(ace)
                    ElseIf (ace.Allowed And exPerm.Value) = exPerm.Value Then
                        allowed.Add(ace)
                    Else
                        ' Entries that neither allow nor deny the permission are kept as candidate
                        ' inherited sources.
                        inherited.Add(ace)
                    End If
                Next

                Dim effectivePerm As New EffectivePermissionDTO() With {.ExpandedName = exPerm.Name}
                For Each basicPerm As Permission In basicPerms
                    ' The first basic permission that shares any bit with the expanded one names
                    ' its group. It is left unset if none matches.
                    If (basicPerm.Value And exPerm.Value) <> 0 Then
                        effectivePerm.BasicName = basicPerm.Name
                        Exit For
                    End If
                Next

                ' One denying entry makes the permission denied even if other entries allow it. In
                ' that case only the denying entries are listed as sources.
                If denied.Count > 0 Then
                    effectivePerm.Denied = True
                    For Each ace As ACE_DTO In denied
                        Dim src As PermissionSource = Convert(ace, isUserMap.ContainsKey(ace.IdentityID))
                        effectivePerm.Sources.Add(src)
                    Next
                ElseIf allowed.Count > 0 Then
                    effectivePerm.Allowed = True
                    For Each ace As ACE_DTO In allowed
                        Dim src As PermissionSource = Convert(ace, isUserMap.ContainsKey(ace.IdentityID))
                        effectivePerm.Sources.Add(src)
                    Next
                Else
                    ' Neither flag is set here, and every remaining entry is listed as a source.
                    For Each ace As ACE_DTO In inherited
                        Dim src As PermissionSource = Convert(ace, isUserMap.ContainsKey(ace.IdentityID))
                        effectivePerm.Sources.Add(src)
                    Next
                End If
                ret.Add(effectivePerm)
            Next
            Return ret
        End Function

        Friend Shared Function GetSecurity(ent As EntityBase) As SecurityDTO
            Dim ret As New SecurityDTO()
            ' For a non-securable type, IsViewable and IsEditable keep their defaults and the ACL
            ' comes from the type.
            If ent.Type.IsSecurable Then
                Dim currentUser As User = User.GetCurrentUser()
                ret.IsViewable = True
                ' Editing needs ChangePermissions on this entity for the current user.
                ret.IsEditable = ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.ChangePermissions, currentUser)
                ret.IsCascadeAllowed = currentUser.IsAdmin(Nothing)
            End If
            ret.ACL = GetACL(ent)
            ret.Permissions = SecurityManager.GetPermissions(ACLType.Security)
            Return ret
        End Function

        Friend Shared Function GetSecurity(et As EntityType, parent As EntityBase) As SecurityDTO
            Dim ret As New SecurityDTO()
            ' Type-level security is viewable and editable only with ChangePermissions on the
            ' type.
            If et.IsSecurable AndAlso et.HasPermissions(Global.LorroZa.Services.Security.Permissions.EntityType.ChangePermissions) Then
                ret.IsViewable = True
                ret.IsEditable = True
            End If
            ret.ACL = GetACL(et, parent)
            ret.Permissions = SecurityManager.GetPermissions(ACLType.Security)
            Return ret
        End Function

        Friend Shared Sub SetSecurity(ent As EntityBase,
                    acl As ACL_DTO, create As Boolean, getIdentity As Func(Of Integer, Identity))
            If ent.Type.IsSecurable Then
                ' On creation without ChangePermissions on the type, the caller's ACL is discarded
                ' and replaced with the type template, so a creator cannot choose the permissions.
                If create AndAlso Not ent.Type.HasPermissions(Global.LorroZa.Services.Security.Permissions.EntityType.ChangePermissions) Then
                    acl = GetACL(ent.Type, ent.GetParent())
                End If
                Dim newACL As New ACL()
                ' getIdentity turns each DTO identity ID into the Identity the ACL needs.
                For Each aceDTO As ACE_DTO In acl.ACEs
                    newACL.Add(getIdentity(aceDTO.IdentityID), aceDTO.Allowed, aceDTO.Denied)
                Next
                ent.ACL.Update(newACL)
            End If
        End Sub

#End Region 'Internal Methods

#Region "Private Methods"

        Private Shared Function GetACL(ent As EntityBase) As ACL_DTO
            Dim ret As New ACL_DTO() With {.Type = LorroZa.Services.Security.ACL_Type.Security, .ACEs = New LorroZa.Services.Security.ACE_Collection()}
            If ent.Type.IsSecurable Then
                ' Iterates only this entity's own ACL, each entry paired with its inherited
                ' counterpart.
                For Each ace As ACE In ent.ACL
                    Dim inherited As ACE = ent.ACL.InheritedACL.GetACE(ace.Identity)
                    ret.ACEs.Add(Convert(ace, inherited))
                Next
            Else
                ' Non-securable entities show the type's ACL, with every entry marked as
                ' inherited.
                For Each ace As ACE In ent.Type.ACL
                    ret.ACEs.Add(Convert(ace, ace))
                Next
            End If
            Return ret
        End Function

        Private Shared Function GetACL(entType As EntityType, parent As EntityBase) As ACL_DTO
            Dim ret As New ACL_DTO() With {.Type = LorroZa.Services.Security.ACL_Type.Security, .ACEs = New LorroZa.Services.Security.ACE_Collection()}
            ' Type entries come first, parent entries override matching identities, and the
            ' creator entry is applied last, so the creator's values win.
            For Each ace As ACE In entType.ACL
                ret.ACEs.Add(Convert(ace, ace))
            Next

            If entType.IsSecurable Then
                If entType.IsParentSecurityCopied Then
                    If parent IsNot Nothing Then AddParentACEs(ret, parent)
                End If
                ' The creator entry is added for the current user, because this template is built
                ' when an entity is created.
                If entType.IsCreatorAdded Then AddCreatorACE(ret, entType)
            End If

            Return ret
        End Function

        Private Shared Sub AddParentACEs(acl As ACL_DTO, parent As EntityBase)
            For Each ace As ACE In parent.ACL
                ' An identity already in the template takes the parent's masked values but keeps
                ' its type-derived Inherited values.
                Dim aceDTO As ACE_DTO = GetACE(acl, ace.Identity.Id)
                If aceDTO IsNot Nothing Then
                    aceDTO.Allowed = (ace.Allowed And 225919) ' Ignore any other permissions besides All
                    aceDTO.Denied = (ace.Denied And 225919) ' Ignore any other permissions besides All
                Else
                    ' Only identities that are new to the template are filtered by the parent
                    ' ACE's ACL type.
                    If ace.ACL.Type = ACLType.Security Then
                        ' No inherited counterpart is given, so parent-only entries are never
                        ' reported as inherited.
                        acl.ACEs.Add(Convert(ace, Nothing))
                    End If
                End If
            Next
        End Sub

        Private Shared Sub AddCreatorACE(acl As ACL_DTO, et As EntityType)
            Dim currentUser As User = User.GetCurrentUser()
            Dim aceDTO As ACE_DTO = GetACE(acl, currentUser.Id)
            If aceDTO IsNot Nothing Then
                ' The creator values are assigned as they are, without the mask Convert applies.
                aceDTO.Allowed = et.CreatorAllowed
                aceDTO.Denied = et.CreatorDenied
            Else
                aceDTO = New ACE_DTO() With {.IdentityID = currentUser.Id, .IdentityName = currentUser.DisplayName, .Allowed = et.CreatorAllowed, .Denied = et.CreatorDenied}
                acl.ACEs.Add(aceDTO)
            End If
        End Sub

        Private Shared Function Convert(src As ACE, inherited As ACE) As ACE_DTO
            ' Allowed, Denied and the inherited values all pass through the same constant mask.
            Dim allowed As Integer = (src.Allowed And 225919)
            Dim denied As Integer = (src.Denied And 225919)
            Dim ret As New ACE_DTO() With {.IdentityID = src.Identity.Id, .IdentityName = src.Identity.DisplayName, .Allowed = allowed, .Denied = denied}
            If inherited IsNot Nothing Then
                ret.Inherited = New InheritedPermissions() With {.Allowed = (inherited.Allowed And 225919), .Denied = (inherited.Denied And 225919)}
            End If
            Return ret
        End Function

        Private Shared Function Convert(src As ACE_DTO, isUser As Boolean) As PermissionSource
            Dim ret As New PermissionSource() With {.IsUser = isUser, .IdentityID = src.IdentityID, .IdentityName = src.IdentityName}
            ' An entry counts as inherited only when both its allowed and denied values equal its
            ' inherited ones. Any explicit change clears the flag.
            If src.Inherited IsNot Nothing AndAlso src.Inherited.Allowed = src.Allowed AndAlso src.Inherited.Denied = src.Denied Then
                ret.Inherited = True
            End If
            Return ret
        End Function

        Private Shared Function GetACE(acl As ACL_DTO, identityID As Integer) As ACE_DTO
            ' Returns the first entry with the ID, or Nothing so callers can add a new entry.
            Return (From dto As ACE_DTO In acl.ACEs Where dto.IdentityID = identityID).FirstOrDefault()
        End Function

#End Region 'Private Methods

    End Class

End Namespace
