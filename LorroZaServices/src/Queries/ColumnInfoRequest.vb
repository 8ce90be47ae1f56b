' Concrete, serializable request that adds no members, carrying only the column identifier and
' fields inherited through ColumnRequest.
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Queries

  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class ColumnInfoRequest
    Inherits ColumnRequest
  End Class

End Namespace
