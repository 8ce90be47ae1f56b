' Data contract for a search group, with a nullable Guid ID, a name and two nullable integer type
' IDs.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class SearchGroupDTO

    ''' <summary>
    ''' A nullable ID allows the object to be sent before any ID is assigned.
    ''' </summary>
    <DataMember()> Public Property ID As Guid?
    <DataMember()> Public Property Name As String
    <DataMember()> Public Property EntTypeID As Integer?
    <DataMember()> Public Property DocTypeID As Integer?

  End Class

End Namespace
