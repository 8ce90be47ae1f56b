' Defines access control lists built from bit-mask permission entries keyed by identity, plus an
' entity-level view that layers an entity's own list over the list of its type. An ACE pairs an
' identity with Allowed and Denied masks. An ACL holds at most one ACE per identity id, and it
' must have a Type before it or its entries can be persisted or deleted. EntityACL stores nothing
' itself: it reads and writes the entity's InternalACL, creating and persisting that list on the
' first add, and treats the type's ACL as inherited. Both GetPermissions methods follow the same
' order: license check, admin shortcut, the user's own entry, then the union of the user's group
' entries with denials winning, and finally a read-only mask.
Imports System.Collections.Generic
Imports System.Linq
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' One identity's entry in one list. An entry made with the public constructor has no owning
    ''' list, so Persist and Delete throw for it.
    ''' </summary>
    <Auditable()>
    Public Class ACE
        Inherits AuditInfoBase(Of ACE, Integer)

        Private _acl As ACL
        Private _identity As Identity
        ''' <summary>
        ''' Allowed and Denied are bit masks over the same permission bits, and Effective combines
        ''' them.
        ''' </summary>
        Private _allowed As Integer
        Private _denied As Integer

        <Auditable("AclId")>
        Public Overridable Property ACL As ACL
            Get
                Return _acl
            End Get
            Protected Set(ByVal value As ACL)
                _acl = value
            End Set
        End Property 'ACL

        <Auditable("IdentityId")>
        Public Overridable Property Identity As Identity
            Get
                Return _identity
            End Get
            Protected Set(ByVal value As Identity)
                _identity = value
            End Set
        End Property 'Identity

        <Auditable()>
        Public Overridable Property Allowed As Integer
            Get
                Return _allowed
            End Get
            Protected Friend Set(ByVal value As Integer)
                _allowed = value
            End Set
        End Property 'Allowed

        <Auditable()>
        Public Overridable Property Denied As Integer
            Get
                Return _denied
            End Get
            Protected Friend Set(ByVal value As Integer)
                _denied = value
            End Set
        End Property 'Denied

        Public Overridable ReadOnly Property Effective As Integer
            Get
                ' A denied bit cancels the matching allowed bit: Allowed 3 (binary 011) with
                ' Denied 2 (binary 010) gives 1.
                Return (Allowed And (Not Denied))
            End Get
        End Property 'Effective

        'these set some practical inheritance rules at runtime.
        'read is inherited as read/none if the allow ace is read.
        <Auditable()>
        Protected Overridable Property ReadAllowed As Integer
            Get
                ' Exposes only bit 1 of Allowed. The setter ignores writes, so the value always
                ' follows Allowed.
                Return (Allowed And 1)
            End Get
            Set(value As Integer)
                'noop
            End Set
        End Property

        <Auditable()>
        Protected Overridable Property ReadDenied As Integer
            Get
                ' Same as ReadAllowed, but for bit 1 of Denied.
                Return (Denied And 1)
            End Get
            Set(value As Integer)
                'noop
            End Set
        End Property

        Protected Sub New()
        End Sub

        Public Sub New(ByVal identity As Identity, ByVal allowed As Integer, ByVal denied As Integer)
            Me.Identity = identity
            Me.Allowed = allowed
            Me.Denied = denied
        End Sub

        Friend Sub New(ByVal acl As ACL, ByVal identity As Identity, ByVal allowed As Integer, ByVal denied As Integer)
            Me.ACL = acl
            Me.Identity = identity
            Me.Allowed = allowed
            Me.Denied = denied
        End Sub

        Public Overrides Sub Delete()
            ' An entry counts as stored only when its list has a Type; entries with no list or
            ' with a transient list are rejected.
            If (ACL Is Nothing OrElse Not ACL.Type.HasValue) Then Throw New InvalidOperationException("Cannot delete transient ACE!")
            ' Removing through the list keeps Items in step. ACL.Remove drops the entry from Items
            ' and calls Delete again; on that second call Remove finds nothing and returns False,
            ' so MyBase.Delete runs once. An entry its list does not hold is deleted directly.
            If (Not ACL.Remove(Identity)) Then MyBase.Delete()
        End Sub

        Public Shared Sub DeleteByIdentity(ByVal ident As Identity)
            ' A Nothing identity or one with Id 0 runs no query. Otherwise the named query runs
            ' with the id, bypassing the Items of any loaded ACL.
            If ident IsNot Nothing AndAlso ident.Id <> 0 Then
                GetQuery("ACE.DeleteByIdentity").SetInt32("id", ident.Id).Execute()
            End If
        End Sub

        Public Overrides Sub Persist()
            ' Same rule as Delete: an entry is saved only through a list that has a Type.
            If (ACL Is Nothing OrElse Not ACL.Type.HasValue) Then Throw New InvalidOperationException("Cannot persist transient ACE!")
            MyBase.Persist()
        End Sub
    End Class

    ''' <summary>
    ''' A list of entries keyed by identity id. A list made with the parameterless constructor has
    ''' no Type and serves as a throwaway working set, as in GetPermissions; only typed lists can be
    ''' persisted or deleted.
    ''' </summary>
    <Auditable()>
    Public Class ACL
        Inherits AuditInfoBase(Of ACL, Integer)
        Implements IACL
        Private _type As ACLType?
        ''' <summary>
        ''' One entry per identity id, so adding an identity again overwrites its entry rather than
        ''' duplicating it.
        ''' </summary>
        Private _items As IDictionary(Of Integer, ACE) = New Dictionary(Of Integer, ACE)

        Public Overridable ReadOnly Property InheritedACL As IACL Implements IACL.InheritedACL
            Get
                ' A plain list has no parent; in this document only EntityACL supplies an
                ' inherited list.
                Return Nothing
            End Get
        End Property

        Public Overridable Shadows Property Type As ACLType? Implements IACL.Type
            Get
                Return _type
            End Get
            Protected Set(ByVal value As ACLType?)
                _type = value
            End Set
        End Property

        Protected Overridable Property Items As IDictionary(Of Integer, ACE)
            Get
                Return _items
            End Get
            Set(value As IDictionary(Of Integer, ACE))
                _items = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(type As ACLType)
            Me.Type = type
        End Sub

        Public Overrides Sub Delete()
            If (Not Type.HasValue) Then
                Throw New InvalidOperationException("Cannot delete transient ACL!")
            End If
            MyBase.Delete()
        End Sub


        Public Overrides Sub Persist()
            If (Not Type.HasValue) Then
                Throw New InvalidOperationException("Cannot persist transient ACL!")
            End If
            MyBase.Persist()
        End Sub

        ''' <summary>
        ''' An existing entry for the id is updated in place and keeps the same ACE object;
        ''' otherwise a new ACE is created with this list as its owner. Calling Add twice for one
        ''' identity leaves a single entry holding the last masks.
        ''' </summary>
        Public Overridable Sub Add(ByVal identity As Identity, ByVal allowed As Integer, ByVal denied As Integer) Implements IACL.Add
            Dim ace As ACE = Nothing
            If (Items.TryGetValue(identity.Id, ace)) Then
                ace.Allowed = allowed
                ace.Denied = denied
            Else
                ace = New ACE(Me, identity, allowed, denied)
                Items(identity.Id) = ace
            End If
        End Sub

        Public Overridable Function Contains(ByVal identity As Identity) As Boolean Implements IACL.Contains
            Return (Items.ContainsKey(identity.Id))
        End Function

        ''' <summary>
        ''' True only when the identity is listed with exactly these masks. EntityACL.Add uses this
        ''' to spot entries identical to the inherited ones.
        ''' </summary>
        Public Overridable Function Contains(ByVal identity As Identity, ByVal allowed As Integer, ByVal denied As Integer) As Boolean Implements IACL.Contains
            Dim ace As ACE = Nothing
            If (Items.TryGetValue(identity.Id, ace) AndAlso ace.Allowed = allowed AndAlso ace.Denied = denied) Then Return True
            Return False
        End Function

        Public Overridable Function Remove(ByVal identity As Identity) As Boolean Implements IACL.Remove
            Dim ace As ACE = Nothing
            ' Returns False for an unlisted identity without touching storage. For a listed one,
            ' the entry leaves Items before ace.Delete runs, which is what lets ACE.Delete fall
            ' through to the base delete.
            If (Not Items.TryGetValue(identity.Id, ace)) Then Return False
            Items.Remove(identity.Id)
            ace.Delete()
            Return True
        End Function

        ''' <summary>
        ''' Makes this list mirror acl: every entry of acl is added or overwritten, then entries
        ''' whose identity acl lacks are removed.
        ''' </summary>
        Public Overridable Sub Update(ByVal acl As ACL) Implements IACL.Update
            For Each ace As ACE In acl
                Add(ace.Identity, ace.Allowed, ace.Denied)
            Next
            ' Items is copied with ToList because Remove changes the dictionary during the loop.
            For Each ace As ACE In Items.Values.ToList()
                If (Not acl.Contains(ace.Identity)) Then Remove(ace.Identity)
            Next
        End Sub

        Public Overridable Function GetACE(identity As Identity) As ACE Implements IACL.GetACE
            Dim ace As ACE = Nothing
            If (Not Items.TryGetValue(identity.Id, ace)) Then Return Nothing
            Return ace
        End Function

        Public Overridable Function GetACEs() As IEnumerable(Of ACE) Implements IACL.GetACEs
            Return Items.Values
        End Function

        ''' <summary>
        ''' Returns a permission mask for usr, or for the current user when none is given. A user
        ''' with license None gets 0, and an admin gets -1, which has every bit set. Otherwise the
        ''' user's own entry decides outright. Without one, the entries for all the user's identity
        ''' ids are copied into a throwaway list and their group entries are combined.
        ''' </summary>
        Public Overridable Function GetPermissions(Optional ByVal usr As User = Nothing) As Integer Implements IACL.GetPermissions
            If usr Is Nothing Then usr = User.GetCurrentUser()
            If usr.LicenseType = UserLicenseType.None Then Return 0
            Dim idents As ISet(Of Integer) = usr.GetIdentityIDs()
            Dim perms As Integer
            If (usr.IsAdmin(idents)) Then
                perms = -1
            Else
                Dim ace As ACE = GetACE(usr)
                If (ace IsNot Nothing) Then
                    perms = ace.Effective
                Else
                    Dim x As New ACL()
                    x.Add(Me, idents)
                    perms = x.GetGroupPermissions()
                End If
            End If
            ' A read-only license keeps only bit 1, whatever the lists grant: -1 becomes 1, and 6
            ' becomes 0.
            If (usr.LicenseType = UserLicenseType.ReadOnly) Then
                perms = perms And 1
            End If
            Return perms
        End Function

        Public Overridable Function HasPermissions(ByVal perms As Integer, Optional ByVal usr As User = Nothing) As Boolean Implements IACL.HasPermissions
            ' True only when every requested bit is granted. With 1 granted, asking for 3 gives 1
            ' And 3 = 1, which is not 3, so the result is False; asking for 0 is always True.
            Return ((GetPermissions(usr) And perms) = perms)
        End Function

        ''' <summary>
        ''' Copies into this list only those entries of acl whose identity id is in ids. A Nothing
        ''' acl adds nothing, so a missing list contributes no permissions.
        ''' </summary>
        Protected Friend Overridable Sub Add(ByVal acl As ACL, ByVal ids As ISet(Of Integer))
            If (acl Is Nothing) Then Return
            For Each ace In acl.Items.Values
                If (ids.Contains(ace.Identity.Id)) Then
                    Add(ace.Identity, ace.Allowed, ace.Denied)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Only group entries count. Their allowed bits are ORed, their denied bits are ORed, and a
        ''' denial from any group removes that bit: groups allowing 3 and 4, with another group
        ''' denying 2, give 7 And Not 2 = 5.
        ''' </summary>
        Protected Friend Overridable Function GetGroupPermissions() As Integer
            Dim allow As Integer = 0
            Dim deny As Integer = 0
            For Each ace In Items.Values
                If (ace.Identity.IsGroup) Then
                    allow = allow Or ace.Allowed
                    deny = deny Or ace.Denied
                End If
            Next
            Return allow And (Not deny)
        End Function

        ''' <summary>
        ''' Enumerating yields the entries held in Items; Update and EntityACL iterate lists this
        ''' way.
        ''' </summary>
        Private Function GetEnumerator() As IEnumerator(Of ACE) Implements IEnumerable(Of ACE).GetEnumerator
            Return Items.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A view over an entity's permissions. The entity's own entries live in its InternalACL, and
    ''' the inherited ones live in the list of the entity's type. It never holds entries itself, and
    ''' InternalACL may be Nothing until the first Add.
    ''' </summary>
    Public Class EntityACL
        Implements IACL

        Private _Entity As EntityBase

        ''' <summary>
        ''' Always reports Entity; the setter discards any value.
        ''' </summary>
        Property Type As ACLType? Implements IACL.Type
            Get
                Return ACLType.Entity
            End Get
            Protected Set(value As ACLType?)
            End Set
        End Property

        Public Overridable ReadOnly Property InheritedACL As IACL Implements IACL.InheritedACL
            Get
                Return Entity.Type.ACL
            End Get
        End Property

        Protected Property Entity As EntityBase
            Get
                Return _Entity
            End Get
            Set(ByVal value As EntityBase)
                _Entity = value
            End Set
        End Property

        Protected Sub New()
        End Sub

        Friend Sub New(ByVal parent As EntityBase)
            Entity = parent
        End Sub

        Public Sub Add(ByVal identity As Identity, ByVal allowed As Integer, ByVal denied As Integer) Implements IACL.Add

            ' An entry equal to the inherited one is not stored. Any local override for that
            ' identity is removed instead, so the inherited entry applies again. With no inherited
            ' list the condition is Nothing, which If treats as False, and the add proceeds.
            If (InheritedACL?.Contains(identity, allowed, denied)) Then
                'we cant contain the same perms for the inherited access.
                Remove(identity)
                Return
            End If

            ' The entity's list is created with type Entity and persisted before the first entry
            ' goes in, because ACE.Persist rejects entries whose list has no Type.
            If (Entity.InternalACL Is Nothing) Then
                Entity.InternalACL = New ACL(ACLType.Entity)
                Entity.InternalACL.Persist()
            End If
            Entity.InternalACL.Add(identity, allowed, denied)
        End Sub

        Public Overridable Function Contains(ByVal identity As Identity) As Boolean Implements IACL.Contains
            If (Entity.InternalACL Is Nothing) Then Return False
            Return Entity.InternalACL.Contains(identity)
        End Function

        Public Overridable Function Contains(ByVal identity As Identity, ByVal allowed As Integer, ByVal denied As Integer) As Boolean Implements IACL.Contains
            If (Entity.InternalACL Is Nothing) Then Return False
            Return Entity.InternalACL.Contains(identity, allowed, denied)
        End Function

        Public Function Remove(ByVal identity As Identity) As Boolean Implements IACL.Remove
            If (Entity.InternalACL Is Nothing) Then Return False
            Return (Entity.InternalACL.Remove(identity))
        End Function

        ''' <summary>
        ''' Adds go through this class's Add, so entries equal to the inherited ones end up removed
        ''' rather than stored. Local entries missing from acl are then dropped, using a ToList copy
        ''' because Remove changes the underlying dictionary.
        ''' </summary>
        Public Sub Update(ByVal acl As ACL) Implements IACL.Update
            For Each ace In acl
                Add(ace.Identity, ace.Allowed, ace.Denied)
            Next
            If (Entity.InternalACL Is Nothing) Then Return
            For Each ace In Entity.InternalACL.ToList()
                If (Not acl.Contains(ace.Identity)) Then Remove(ace.Identity)
            Next
        End Sub

        Public Overridable Function GetACE(identity As Identity) As ACE Implements IACL.GetACE
            ' Only the entity's own entries are searched, so an identity with only an inherited
            ' entry gives Nothing here.
            Return Entity.InternalACL?.GetACE(identity)
        End Function

        Public Function GetACEs() As IEnumerable(Of ACE) Implements IACL.GetACEs
            If (Entity.InternalACL Is Nothing) Then Return Enumerable.Empty(Of ACE)
            Return Entity.InternalACL.GetACEs()
        End Function

        Public Function GetPermissions(Optional ByVal usr As User = Nothing) As Integer Implements IACL.GetPermissions
            'need this for the group permissions during runtime.
            If (usr Is Nothing) Then usr = User.GetCurrentUser()
            If (usr.LicenseType = UserLicenseType.None) Then Return 0
            Dim idents As ISet(Of Integer) = usr.GetIdentityIDs()
            Dim perms As Integer
            If (usr.IsAdmin(idents)) Then
                perms = -1
            Else
                ' Unlike ACL.GetPermissions, this first merges the type's list into a throwaway
                ' list, then the entity's own list for securable types. Because Add overwrites by
                ' id, the entity's entry replaces the type's entry for the same identity. A direct
                ' entry for the user then decides, or else the combined group entries do.
                Dim acl As New ACL()
                acl.Add(Entity.Type.ACL, idents)
                If (Entity.Type.IsSecurable) Then
                    acl.Add(Entity.InternalACL, idents)
                End If
                Dim ace As ACE = acl.GetACE(usr)
                If (ace Is Nothing) Then
                    perms = acl.GetGroupPermissions()
                Else
                    perms = ace.Effective
                End If
            End If
            If (usr.LicenseType = UserLicenseType.ReadOnly) Then
                perms = perms And 1
            End If
            Return perms
        End Function

        Public Function HasPermissions(ByVal perms As Integer, Optional ByVal user As User = Nothing) As Boolean Implements IACL.HasPermissions
            Return ((GetPermissions(user) And perms) = perms)
        End Function

        ''' <summary>
        ''' Hands this entity's own entries down to each of its descendants. An identity that a
        ''' descendant lacks is added; one it holds is overwritten only with updateMatching; the
        ''' descendant's entries for identities this list lacks are removed only with
        ''' deleteConflicting.
        ''' </summary>
        Public Overridable Sub Cascade(ByVal updateMatching As Boolean, ByVal deleteConflicting As Boolean)
            ' Only this entity's own entries are cascaded, taken as a snapshot before any
            ' descendant changes.
            Dim own = GetACEs().ToList()
            For Each id In Entity.GetDescendantIDs()
                ' Each descendant is loaded by id and changed through its own ACL, so that list's
                ' Add rules apply to what arrives.
                Dim acl = EntityBase.Load(id).ACL
                For Each ace In own
                    If updateMatching OrElse Not acl.Contains(ace.Identity) Then acl.Add(ace.Identity, ace.Allowed, ace.Denied)
                Next
                If deleteConflicting Then
                    For Each ace In acl.GetACEs().ToList()
                        ' Identities are compared by Id, and the ToList copy lets entries be
                        ' removed during the loop.
                        If Not own.Any(Function(o) o.Identity.Id = ace.Identity.Id) Then acl.Remove(ace.Identity)
                    Next
                End If
            Next
        End Sub

        Private Function GetEnumerator() As IEnumerator(Of ACE) Implements IEnumerable(Of ACE).GetEnumerator
            'this is everything.
            Dim items As New Dictionary(Of Integer, ACE)
            'the inherited aces go in first
            If (Not InheritedACL Is Nothing) Then
                For Each ace In InheritedACL
                    items(ace.Identity.Id) = ace
                Next
            End If
            If (Not Entity.InternalACL Is Nothing) Then
                For Each ace In Entity.InternalACL
                    items(ace.Identity.Id) = ace
                Next
            End If
            Return items.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
