' Serializable list of ColumnReference items, each written as an element named Form.
Imports System.Runtime.Serialization

Namespace Extensions

  <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Form")>
  Public NotInheritable Class ColumnReferences
    Inherits Collections.Generic.List(Of ColumnReference)

  End Class

End Namespace
