' Describes one node of a process tree together with its children. Each node nests its child nodes
' in Nodes, so a whole tree travels as one recursive message.
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Processes

   <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessTreeNodeDTO

#Region " Properties "

      ''' <summary>
      ''' The node's own ID is a Guid, while ObjectID carries a separate integer ID.
      ''' </summary>
      <DataMember()>
      Public Property ID As Guid

      <DataMember()>
      Public Property ObjectID As Integer

      <DataMember()>
      Public Property ParentID As Integer?

      <DataMember()>
      Public Property Icon As String

      <DataMember()>
      Public Property Name As String

      <DataMember()>
      Public Property Type As String

      ''' <summary>
      ''' Child nodes, each serialized as a Node element, and the same shape repeats at every level.
      ''' </summary>
      <DataMember()>
      Public Property Nodes As ProcessTreeNodeCollection

#End Region

   End Class

   <CollectionDataContract(ItemName:="Node", [Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
   Public NotInheritable Class ProcessTreeNodeCollection

      Inherits List(Of ProcessTreeNodeDTO)

   End Class

End Namespace
