' Serializable list of ColumnTypeDTO entries, each written as an element named Type.
Imports System.Runtime.Serialization

Namespace Extensions

  <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Type")>
  Public NotInheritable Class ColumnTypeCollection
    Inherits Collections.Generic.List(Of ColumnTypeDTO)

  End Class

End Namespace
