' GroupMember is the link record between a Group, its parent, and a User, its child, exposing them
' under audited names. GroupMemberCollection is a group's map of these links keyed by user ID. New
' links are made only through the collection's Add overloads, which ignore duplicates and add
' nothing to the Everyone group.
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Collections

Namespace Security

  <Auditable()>
  Public Class GroupMember
    Inherits MapCollectionItem(Of GroupMember, Group, User)

#Region " Public Properties "

    <Auditable("GroupId")>
    Public Overridable Property [Group]() As Group
      Get
        Return Parent
      End Get
      Protected Set(ByVal value As Group)
        Parent = value
      End Set
    End Property

    <Auditable("MemberId")>
    Public Overridable Property Member() As User
      Get
        Return Child
      End Get
      Protected Set(ByVal value As User)
        Child = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Protected Sub New()
    End Sub

    Friend Sub New(ByVal [group] As Group, ByVal member As User)
      MyBase.New([group], member)
    End Sub

#End Region

#Region " Public Methods "

    Public Overrides Sub Delete()
      ' The removal goes through the parent's collection. The base Delete runs only when the
      ' collection did not hold this child.
      If Parent.Members.Remove(Child) Then
        Return
      End If

      MyBase.Delete()
    End Sub

#End Region

  End Class

  Public Class GroupMemberCollection
    Inherits MapCollection(Of GroupMember, Group, User)

#Region " Constructors "

    Protected Sub New()
    End Sub

    Friend Sub New(ByVal parent As Group)
      MyBase.New(parent)
    End Sub

#End Region

#Region " Public Methods "

    Public Overloads Sub Add(ByVal usr As User)
      ' The Everyone group never stores explicit members. An ID already present is a no-op, so the
      ' existing link is kept rather than replaced.
      If Parent.IsEveryone OrElse Items.ContainsKey(usr.Id) Then
        Return
      End If

      Items(usr.Id) = New GroupMember(Parent, usr)
    End Sub

    Public Overloads Sub Add(ByVal usrId As Integer)
      ' Checking before User.Load means duplicates, and any add to Everyone, cost no load.
      If Parent.IsEveryone OrElse Items.ContainsKey(usrId) Then
        Return
      End If

      Dim usr = User.Load(usrId)
      ' An unknown ID, where Load returns Nothing, is skipped with no error.
      If usr IsNot Nothing Then
        Items(usr.Id) = New GroupMember(Parent, usr)
      End If
    End Sub

#End Region

  End Class

End Namespace
