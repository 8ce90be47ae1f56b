' Data contract pairing a type string with a name, used as an item of ColumnReferences.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class ColumnReference

    <DataMember()> Public Property Type As String
    <DataMember()> Public Property Name As String

  End Class

End Namespace
