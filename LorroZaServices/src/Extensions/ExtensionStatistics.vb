' Serializable list of ColumnStatistics entries, each written as an element named Column.
Imports System.Runtime.Serialization

Namespace Extensions

  <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Column")>
  Public NotInheritable Class ExtensionStatistics
    Inherits Collections.Generic.List(Of ColumnStatistics)

  End Class

End Namespace
