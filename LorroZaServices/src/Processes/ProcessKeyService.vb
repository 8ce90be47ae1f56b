' Holds the client proxy for process keys plus contracts shared across the process services: the
' key list, a move request, and the abstract base that decision, key and process records build on.
' The proxy forwards each call through the inherited Invoke with a lambda over IProcessKeyService,
' in the same way the decision client does.
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Processes

   Public NotInheritable Class ProcessKeyServiceClient

      Inherits ServiceClient(Of IProcessKeyService)
      Implements IProcessKeyService

#Region " IProcessKeys Members "

      Function LoadKey(keyID As Integer) As ServiceResponse(Of ProcessKeyDTO) Implements IProcessKeyService.LoadKey
         Return MyBase.Invoke(Of ServiceResponse(Of ProcessKeyDTO))(Function(service) service.LoadKey(keyID))
      End Function

      Function SaveKey(key As ProcessKeyDTO) As ServiceResponse Implements IProcessKeyService.SaveKey
         Return MyBase.Invoke(Of ServiceResponse)(Function(service) service.SaveKey(key))
      End Function

      ''' <summary>
      ''' Keys are listed per process, by the process ID.
      ''' </summary>
      Function ListKeys(procID As Integer) As ServiceResponse(Of ProcessKeyCollection) Implements IProcessKeyService.ListKeys
         Return MyBase.Invoke(Of ServiceResponse(Of ProcessKeyCollection))(Function(service) service.ListKeys(procID))
      End Function

#End Region

   End Class

   ''' <summary>
   ''' Each key in the list serializes as a Key element.
   ''' </summary>
   <CollectionDataContract(ItemName:="Key", [Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessKeyCollection

      Inherits List(Of ProcessKeyDTO)

   End Class

   ''' <summary>
   ''' Carries no logic of its own and only names a source node, a target node and a DropType.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class MoveRequest

#Region " Properties "

      <DataMember()>
      Public Property SourceID As Integer

      <DataMember()>
      Public Property TargetID As Integer

      <DataMember()>
      Public Property DropType As Processes.DropType

#End Region

   End Class

   ''' <summary>
   ''' Because the class is MustInherit, only derived records such as ProcessDecisionDTO,
   ''' ProcessKeyDTO and ProcessDTO are ever sent. With DataContract on the base, its members
   ''' serialize ahead of each subclass's own.
   ''' </summary>
   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public MustInherit Class ProcessNodeDTO

#Region " Properties "

      <DataMember()>
      Public Property ID As Integer

      ''' <summary>
      ''' Nullable, so a node may have no parent.
      ''' </summary>
      <DataMember()>
      Public Property ParentID As Integer?

      <DataMember()>
      Public Property ProcessID As Integer

      ''' <summary>
      ''' A string kept apart from the integer ID.
      ''' </summary>
      <DataMember()>
      Public Property CustomID As String

      <DataMember()>
      Public Property Icon As String

      <DataMember()>
      Public Property Name As String

      <DataMember()>
      Public Property Description As String

#End Region

   End Class

End Namespace
