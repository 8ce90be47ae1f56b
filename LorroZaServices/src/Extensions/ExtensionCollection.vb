' Serializable list of ExtensionDTO entries, each written as an element named Extension.
Imports System.Runtime.Serialization

Namespace Extensions

  <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Extension")>
  Public NotInheritable Class ExtensionCollection
    Inherits Collections.Generic.List(Of ExtensionDTO)

  End Class

End Namespace
