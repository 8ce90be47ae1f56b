' Group is an identity that holds users through a member collection and can be enumerated as those
' users. The three built-in groups (Everyone, Administrators, System Administrators) are told
' apart by identity type. Their IDs are looked up by name once and then kept in a shared cache.
' Membership checks run a stored query instead of reading the loaded Members collection. Delete
' refuses built-in groups, skips unsaved ones, and raises the shared PreDelete event before the
' base delete runs, so handlers still see a persisted group.
Imports System.Collections.Generic

Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections

Namespace Security

  <Auditable("AuditIdentity")>
  Public Class Group
    Inherits Identity
    Implements IEnumerable(Of User)

#Region " Public Shared Events "

    Public Delegate Sub PreDeleteEventHandler(ByVal grp As Group)

    Public Shared Event PreDelete As PreDeleteEventHandler

#End Region

#Region " Private Shared Class Members "

    ''' <summary>
    ''' Keys are built-in group names, compared case-insensitively. The cache is shared by every
    ''' instance and thread, so access goes through the lock in GetCachedID. This class never
    ''' removes entries, so a cached ID lasts for the life of the process.
    ''' </summary>
    Private Shared ReadOnly CachedIDs As Dictionary(Of String, Integer) =
        New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

#End Region

#Region " Public Properties "

    <Auditable()>
    Public Overrides ReadOnly Property IdentityClass() As String
      Get
        Return "Group"
      End Get
    End Property

    Public Overrides ReadOnly Property IsBuiltIn() As Boolean
      Get
        ' Any identity type other than plain Group counts as built-in, so Everyone, Administrators
        ' and System Administrators all report true here and Delete rejects them.
        Return Me.IdentityType <> IdentityType.Group
      End Get
    End Property

    Public Overridable ReadOnly Property IsEveryone() As Boolean
      Get
        Return Me.IdentityType = IdentityType.Everyone
      End Get
    End Property

    Public Overridable ReadOnly Property IsAdministrators() As Boolean
      Get
        Return Me.IdentityType = IdentityType.Administrators
      End Get
    End Property

    Public Overridable ReadOnly Property IsSystemAdministrators() As Boolean
      Get
        Return Me.IdentityType = IdentityType.SystemAdministrators
      End Get
    End Property

    ''' <summary>
    ''' Each instance creates its own collection with itself as parent, so users added through
    ''' Members attach to this group.
    ''' </summary>
    Private _members As GroupMemberCollection = New GroupMemberCollection(Me)

    Public Overridable Property Members() As GroupMemberCollection
      Get
        Return _members
      End Get
      Protected Set(ByVal value As GroupMemberCollection)
        _members = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

    Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
      MyBase.New(IdentityType.Group, name, desc)
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' This hits the store through the shared overload, so unsaved additions to Members are not
    ''' seen. A Nothing user fails on user.Id.
    ''' </summary>
    Public Overridable Function Contains(ByVal user As User) As Boolean
      Return Group.Contains(Id, user.Id)
    End Function

    Public Overrides Sub Delete()
      ' The built-in check comes before the Id check, so deleting a built-in group throws even
      ' when it was never saved.
      If IsBuiltIn Then
        Throw New NotSupportedException("Built-in groups cannot be deleted!")
      End If

      ' An Id of 0 means the group was never saved. There is nothing to delete, and PreDelete is
      ' not raised.
      If Id = 0 Then
        Return
      End If

      RaiseEvent PreDelete(Me)
      MyBase.Delete()
    End Sub

    Public Overrides Function GetGroupIDs() As System.Collections.Generic.HashSet(Of Integer)
      ' The effective set is this group plus Everyone. For Everyone itself the two IDs are equal
      ' and the set holds one entry, for example {5, 5} becomes {5}.
      Return New HashSet(Of Integer)(New Integer() {Me.Id, GetEveryoneID()})
    End Function

#End Region

#Region " IEnumerable<User> Implementation "

    Private Function GetEnumerator() As IEnumerator(Of User) Implements IEnumerable(Of User).GetEnumerator
      ' Each GroupMember held by Members is projected to its User, so enumerating a group yields
      ' users, not link records.
      Return Members.Select(Function(item) item.Member).GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

#End Region

#Region " Internal Shared Members "

    Friend Shared Function Contains(ByVal groupId As Integer, ByVal userId As Integer) As Boolean
      ' The query returns a count as Long. Any positive count means the user belongs to the group.
      Return GetQuery("Group.Contains").
          SetInt32("gid", groupId).
          SetInt32("uid", userId).
          Result(Of Long)() > 0
    End Function

#End Region

#Region " Public Shared Members "

    Public Overloads Shared Function GetEveryone() As Group
      Return Load(GetEveryoneID())
    End Function

    Public Overloads Shared Function GetAdministrators() As Group
      Return Load(GetAdministratorsID())
    End Function

    Public Overloads Shared Function GetSystemAdministrators() As Group
      Return Load(GetSystemAdministratorsID())
    End Function

    Friend Overloads Shared Function GetEveryoneID() As Integer
      Return GetCachedID("Everyone")
    End Function

    Public Overloads Shared Function GetAdministratorsID() As Integer
      Return GetCachedID("Administrators")
    End Function

    Public Overloads Shared Function GetSystemAdministratorsID() As Integer
      Return GetCachedID("System Administrators")
    End Function

    Private Overloads Shared Function GetCachedID(ByVal name As String) As Integer
      Dim cachedId As Integer = 0

      ' The lock covers both the lookup and the load, so concurrent first calls load each name
      ' only once. If LoadByName returns Nothing, .Id throws before Add, nothing is cached, and
      ' the next call tries again.
      SyncLock CachedIDs
        If Not CachedIDs.TryGetValue(name, cachedId) Then
          cachedId = LoadByName(name).Id
          CachedIDs.Add(name, cachedId)
        End If
      End SyncLock

      Return cachedId
    End Function

    Public Shared Function ListIDs() As IEnumerable(Of Integer)
      Return GetQuery("Group.ListIDs").List(Of Integer)()
    End Function

    Public Overloads Shared Function Load(ByVal id As Integer) As Group
      Return CurrentSession.Load(Of Group)(id)
    End Function

    Public Overloads Shared Function LoadByName(ByVal name As String) As Group
      ' Returns whatever single result the named query yields for the name. The caller gets no
      ' other filtering.
      Return GetQuery("Group.Load").
          SetString("name", name).
          Result(Of Group)()
    End Function

#End Region

  End Class

End Namespace
