' Lists the resources to move and an optional destination ID.
Imports System
Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Resources
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class MoveRequest
#Region " Properties "

    ''' <summary>
    ''' When built in code this starts empty, never Nothing. DataContractSerializer does not run
    ''' initializers, though.
    ''' </summary>
    <DataMember>
    Public Property SourceIDs As New GuidCollection

    <DataMember>
    Public Property DestinationID As Guid?

#End Region

  End Class
End Namespace
