' Describes where a permission comes from as a data contract: the identity's ID and name, whether
' that identity is a user, and whether the permission was inherited.
Imports System.Runtime.Serialization

Namespace Security

  ''' <summary>
  ''' Represents a source of a permission.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
  Public NotInheritable Class PermissionSource

    <DataMember()> _
    Public Property [IsUser] As Boolean
    <DataMember()> _
    Public Property IdentityID As Integer
    <DataMember()> _
    Public Property IdentityName As String
    <DataMember()> _
    Public Property Inherited As Boolean

  End Class

End Namespace
