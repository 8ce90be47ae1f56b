' Data contracts for access control lists and computed effective permissions. An ACL_DTO holds its
' type and a list of ACE_DTO entries. Each entry pairs an identity with Integer Allowed and Denied
' values, plus a nested InheritedPermissions that keeps the same two values separate from the
' entry's own. EffectivePermissionDTO instead reports Boolean Allowed and Denied for each named
' permission, along with the list of sources behind it.
Imports System.Runtime.Serialization

Namespace Security

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ACE_DTO

    <DataMember()>
    Public Property [IdentityID]() As Integer

    <DataMember()>
    Public Property [IdentityName]() As String

    <DataMember()>
    Public Property [Allowed]() As Integer

    <DataMember()>
    Public Property [Denied]() As Integer

    <DataMember()>
    Public Property [Inherited]() As InheritedPermissions

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class InheritedPermissions

    <DataMember()>
    Public Property [Allowed]() As Integer

    <DataMember()>
    Public Property [Denied]() As Integer

  End Class

  ''' <summary>
  ''' ACE_Collection, EffectivePermissions and PermissionSources declare no constructors, so only
  ''' the implicit parameterless one exists.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ACE")>
  Public NotInheritable Class ACE_Collection
    Inherits List(Of ACE_DTO)
  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ACL_DTO

    <DataMember()>
    Public Property [Type]() As ACL_Type

    <DataMember()>
    Public Property [ACEs]() As ACE_Collection

  End Class

  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Permission")>
  Public NotInheritable Class EffectivePermissions
    Inherits List(Of EffectivePermissionDTO)
  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class EffectivePermissionDTO

    <DataMember()>
    Public Property [BasicName]() As String

    <DataMember()>
    Public Property [ExpandedName]() As String

    <DataMember()>
    Public Property [Allowed]() As Boolean

    <DataMember()>
    Public Property [Denied]() As Boolean

    ''' <summary>
    ''' Sources starts as an empty list, so entries can be added to a newly built permission without
    ''' a null check.
    ''' </summary>
    <DataMember()>
    Public Property [Sources]() As PermissionSources = New PermissionSources()

  End Class

  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Source")>
  Public NotInheritable Class PermissionSources
    Inherits List(Of PermissionSource)
  End Class

End Namespace
