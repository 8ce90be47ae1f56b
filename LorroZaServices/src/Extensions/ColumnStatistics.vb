' Data contract for one column's statistics, holding a name and two 64-bit row counts.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class ColumnStatistics

    <DataMember()> Public Property Name As String
    <DataMember()> Public Property RowCount As Long
    <DataMember()> Public Property RowCountAudit As Long

  End Class

End Namespace
