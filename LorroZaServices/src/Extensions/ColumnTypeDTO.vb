' Data contract describing one available column type.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class ColumnTypeDTO

    ''' <summary>
    ''' ID is a string, matching the codes in ColumnType.
    ''' </summary>
    <DataMember()> Public Property ID As String
    <DataMember()> Public Property Icon As String
    <DataMember()> Public Property Name As String
    <DataMember()> Public Property Description As String

  End Class

End Namespace
