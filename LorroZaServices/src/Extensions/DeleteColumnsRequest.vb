' Request to delete columns by integer ID, with an optional integer Confirmation.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class DeleteColumnsRequest
    ''' <summary>
    ''' These tag names are defined here but are not used in this class.
    ''' </summary>
    Public Const TAG_NAMES As String = "names"
    Public Const TAG_CONFIRMATION As String = "confirmation"

    Public Sub New()
      ' ColumnIDs starts as an empty collection, so callers can add IDs without creating it first.
      ColumnIDs = New IntegerCollection()

    End Sub

    <DataMember()> Public Property ColumnIDs As IntegerCollection
    <DataMember()> Public Property Confirmation As Integer?

  End Class

End Namespace
