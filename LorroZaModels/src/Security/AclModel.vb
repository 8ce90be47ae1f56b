' Builds the client view model of an access control list and reads it back when it is posted. When
' built from a securable, it copies the ACL type and fills InheritedAces from the inherited ACL
' before it fills Aces, so that each own entry can carry the privilege it inherits. On a post,
' Aces is rebuilt lazily from the JSON in AcesData. The query methods list the permissions for the
' ACL type and find entries by identity display name.
Imports System.Web.Script.Serialization
Imports Sydatra.Core.Internals
Imports Sydatra.Client.Serialization
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Services.Security.Permissions

Namespace Security

    Public Class AclModel

        Public Sub New()
            ' parameterless
        End Sub
        ''' <summary>
        ''' Only sets the type. With no ACL to read, Aces stays empty unless AcesData is set before
        ''' the first access.
        ''' </summary>
        Public Sub New(aclType As ACLType)
            Me.AclType = aclType
            Populate()
        End Sub
        Public Sub New(securable As ISecurable)
            Me.SecurableID = securable.SecurableID
            Me.AclType = securable.ACL.Type
            Populate(securable.acl)
        End Sub

#Region "properties"

        Public Property AclType As ACLType
        Private _aces As List(Of AceModel) = Nothing
        Public ReadOnly Property Aces As List(Of AceModel)
            Get
                EnsureAces()
                Return _aces
            End Get
        End Property
        Public Property InheritedAces As New List(Of AceModel)
        Public Property Enabled As Boolean = True
        Public Property SecurableID As Integer?        
        Public ReadOnly Property SupportsTemplates As Boolean
            Get
                Return Not Me.AclType = ACLType.EntityType
            End Get
        End Property
        Public ReadOnly Property SupportsAdvanced As Boolean
            Get
                ' Needs an Entity ACL, a SecurableID (set only by the securable constructor) and a
                ' current user with full control.
                Return (Me.AclType = ACLType.Entity) AndAlso (Me.SecurableID.HasValue) AndAlso (User.GetCurrentUser.HasFullControl)
            End Get
        End Property
        Public Property AcesData As String

#End Region

#Region "population methods"

        Private Sub Populate(Optional securableAcl As IACL = Nothing)

            ' populate aces if securable acl is provided
            If securableAcl IsNot Nothing Then
                ' Inherited entries must be filled first, because GetInheritedPrivilege looks them
                ' up while the own entries are built.
                PoplateAceList(securableAcl.InheritedACL, Me.InheritedAces)
                PoplateAceList(securableAcl, Me.Aces, True)
            End If

        End Sub
        ''' <summary>
        ''' Adds one AceModel per ACE. An ACE whose ACL type differs from this model's type uses its
        ''' own allow and deny as the inherited value. A same-type ACE gets the matching inherited
        ''' entry only when checkInheritedAces is true, and none otherwise. A null ACL or list adds
        ''' nothing.
        ''' </summary>
        Private Sub PoplateAceList(acl As IACL, list As List(Of AceModel), Optional checkInheritedAces As Boolean = False)

            ' declare
            Dim aceModel As AceModel = Nothing
            Dim inherited As Privilege = Nothing

            ' ensure we have an acl and a list
            If (acl IsNot Nothing) AndAlso (list IsNot Nothing) Then

                ' process acl
                For Each ace In acl

                    inherited = Nothing

                    ' ace type not the same as securables acl type; get ancestor permission
                    If ace.ACL.Type <> Me.AclType Then
                        inherited = New Privilege(ace.Allowed, ace.Denied)
                    Else

                        ' get inherited permissions if applicable
                        If ace.ACL.Type = Me.AclType AndAlso checkInheritedAces Then
                            inherited = GetInheritedPrivilege(ace)
                        End If

                    End If

                    ' create ace model and add to list
                    aceModel = New AceModel(ace.Identity.Id, ace.Identity.DisplayName, ace.Allowed, ace.Denied, inherited)
                    list.Add(aceModel)

                Next

            End If

        End Sub
        ''' <summary>
        ''' Copies the allow and deny of the first inherited entry with the same identity id.
        ''' Returns Nothing when there is no match, for example when identity 7 is absent from
        ''' InheritedAces.
        ''' </summary>
        Private Function GetInheritedPrivilege(ace As ACE) As Privilege
            Return Me.InheritedAces.Where(
                Function(item) item.id = ace.Identity.Id
            ).Select(
                Function(item) New Privilege(item.allow, item.deny)
            ).FirstOrDefault
        End Function
        ''' <summary>
        ''' Runs once: after _aces is set, later changes to AcesData are ignored. Null or empty data
        ''' gives an empty list; otherwise the posted JSON array is deserialized.
        ''' </summary>
        Private Sub EnsureAces()

            ' reflects assumption aces are populated if data is nothing
            If _aces Is Nothing Then

                ' initialize aces
                If String.IsNullOrEmpty(Me.AcesData) Then
                    _aces = New List(Of AceModel)
                Else

                    ' source is posted data (round trip)
                    Dim serializer = New JavaScriptSerializer()
                    _aces = serializer.Deserialize(Of List(Of AceModel))(Me.AcesData)

                End If

            End If

        End Sub

#End Region

#Region "retrieve information"

        Public Function GetPermissions() As List(Of PermissionModel)
            Return Permission.GetPermissions(Me.AclType).Select(
                Function(perm) New PermissionModel(perm.Name, perm.Value, perm.IsBasic)
            ).ToList
        End Function
        Public Function HasBasicPermissions() As Boolean
            Return Permission.GetBasicPermissions(Me.AclType).Count() > 0
        End Function
        
        ''' <summary>
        ''' Matches on display name ignoring case, not on identity id, and returns the first match
        ''' or Nothing.
        ''' </summary>
        Public Function GetAce(identity As Identity) As AceModel
            For Each ace In Me.Aces
                If String.Compare(ace.name, identity.DisplayName, True) = 0 Then
                    Return ace
                End If
            Next
            Return Nothing
        End Function
        Public Function Contains(identity As Identity) As Boolean
            Return GetAce(identity) IsNot Nothing
        End Function

#End Region

    End Class

End Namespace
