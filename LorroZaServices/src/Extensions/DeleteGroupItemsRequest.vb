' Serializable request that carries a set of Guid item IDs.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class DeleteGroupItemsRequest

    <DataMember()> Public Property ItemIDs As Collections.Generic.HashSet(Of Guid)

    Public Sub New()
      MyBase.New
      ' The set starts empty, and HashSet ignores duplicate Guids.
      ItemIDs = New System.Collections.Generic.HashSet(Of Guid)

    End Sub
  End Class

End Namespace
