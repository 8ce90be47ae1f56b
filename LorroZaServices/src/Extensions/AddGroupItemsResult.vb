' Serializable result that returns a set of Guid item identifiers.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class AddGroupItemsResult

    <DataMember()> Public Property ItemIDs As Collections.Generic.HashSet(Of Guid)

    Public Sub New()
      MyBase.New
      ' The set starts empty, so a result with no items has an empty set rather than Nothing.
      ItemIDs = New System.Collections.Generic.HashSet(Of Guid)

    End Sub

  End Class

End Namespace
