Imports Sydatra.Services.Collections
Imports System.Runtime.Serialization

Namespace Security

  ''' <summary>
  ''' Represents a request to delete groups.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
  Public NotInheritable Class DeleteGroupsRequest

    ''' <summary>
    ''' Represents the IDs of the groups to be deleted.
    ''' </summary>
    <DataMember()> _
    Public Property GroupIDs As New IntegerCollection

    ''' <summary>
    ''' Represents the optional value of whether references to deleted groups should be removed.
    ''' </summary>
    <DataMember()> _
    Public Property [RemoveReferences] As Boolean

  End Class

End Namespace
