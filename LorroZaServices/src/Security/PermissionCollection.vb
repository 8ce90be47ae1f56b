Imports System.Runtime.Serialization

Namespace Security

  ''' <summary>
  ''' A collection of <see cref="PermissionDTO">Permission</see> items.
  ''' </summary>
  ''' <seealso cref="Permissions" />
  <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Permission")> _
  Public NotInheritable Class PermissionCollection
    Inherits List(Of PermissionDTO)
  End Class

End Namespace
