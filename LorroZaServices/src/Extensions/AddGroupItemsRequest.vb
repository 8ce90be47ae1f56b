' Serializable request that names a group by Guid and carries a set of integer column IDs for it.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class AddGroupItemsRequest

    <DataMember()> Public Property GroupID As Guid
    <DataMember()> Public Property ColumnIDs As Collections.Generic.HashSet(Of Integer)

    Public Sub New()
      MyBase.New
      ' The constructor starts the set empty so callers can add to it directly, and HashSet
      ' silently drops repeated column IDs.
      ColumnIDs = New Collections.Generic.HashSet(Of Integer)

    End Sub

  End Class

End Namespace
