' Defines the data contracts the explorer service exchanges and a client that forwards its three
' operations. Context filters pair a string ID with a dictionary of named parameters. The explorer
' result is a tree: ExplorerDTO holds a node collection, and each ExplorerNodeDTO holds another
' collection of the same type, which can nest to any depth. Each client method wraps the matching
' IExplorerService call in a lambda for the inherited Invoke and returns its response unchanged.
Imports Sydatra.Services
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports Sydatra.Services.Collections

Namespace Explorer

  ''' <summary>
  ''' Every constructor creates Params, so code that builds a filter can add parameters straight
  ''' away without a null check.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public Class ContextFilterDTO
    <DataMember> Public Property ID As String
    <DataMember> Public Property Params As ContextFilterParameters
    Sub New()
      MyBase.New()
      Params = New ContextFilterParameters
    End Sub
    Public Sub New(ByVal filterID As String)
      MyBase.New()
      Params = New ContextFilterParameters
      ID = filterID
    End Sub
    ''' <summary>
    ''' For example, New ContextFilterDTO("f", "k", 5) yields ID "f" and a Params dictionary holding
    ''' the single entry k → 5.
    ''' </summary>
    Public Sub New(ByVal filterID As String, ByVal key As String, ByVal value As Object)
      MyBase.New()
      Params = New ContextFilterParameters
      ID = filterID
      Params.Add(key, value)
    End Sub
  End Class

  <CollectionDataContract(Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Filter")>
  Public NotInheritable Class ContextFilterCollection
    Inherits List(Of ContextFilterDTO)
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Creates the collection already holding one filter built from the three arguments.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal key As String, ByVal value As Object)
      MyBase.New()
      Add(id, key, value)
    End Sub
    ''' <summary>
    ''' Overloads keeps the inherited List.Add(item) available beside this shortcut, which builds a
    ''' one-parameter filter and appends it.
    ''' </summary>
    Public Overloads Sub Add(ByVal id As String, ByVal key As String, ByVal value As Object)
      MyBase.Add(New ContextFilterDTO(id, key, value))
    End Sub
  End Class

  ''' <summary>
  ''' Serialized as Parameter elements, each with a Key and a Value child. Because values are typed
  ''' Object, only runtime types the serializer can resolve will round-trip.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Parameter", KeyName:="Key", ValueName:="Value")>
  Public NotInheritable Class ContextFilterParameters
    Inherits Dictionary(Of String, Object)
  End Class

  ''' <summary>
  ''' FolderID is an Integer here, while ExplorerRequest carries FolderID as a String. Code that
  ''' builds one request from the other must convert between them.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class ExplorerNodesRequest
    <DataMember> Public Property EntityID As Integer
    <DataMember> Public Property FolderID As Integer
    <DataMember> Public Property IncludeTabs As Boolean
  End Class

  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class ExplorerRequest
    ''' <summary>
    ''' A constant rather than a data member, so it is never part of the serialized request.
    ''' </summary>
    Public Const TAG_TYPE As String = "Type"
    <DataMember> Public Property EntityID As Integer
    <DataMember> Public Property FolderID As String
    ''' <summary>
    ''' Initialized to an empty collection on construction, so callers can add expanded folder IDs
    ''' without creating it first.
    ''' </summary>
    <DataMember> Public Property Expanded As IntegerCollection = New IntegerCollection
    <DataMember> Public Property IncludeTabs As Boolean
  End Class

  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class EntityTypeDTO
    <DataMember> Public Property ID As Integer
    <DataMember> Public Property Icon As String
    <DataMember> Public Property Name As String
  End Class

  <CollectionDataContract(Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Type")>
  Public NotInheritable Class EntityTypeCollection
    Inherits List(Of EntityTypeDTO)
  End Class

  ''' <summary>
  ''' FolderID is nullable, so a result can arrive without a folder value. Nodes has no initializer,
  ''' unlike ExplorerNodeDTO.Nodes, and stays Nothing until set.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class ExplorerDTO
    <DataMember> Public Property EntityID As Integer
    <DataMember> Public Property FolderID As Integer?
    <DataMember> Public Property SelectedID As Integer
    <DataMember> Public Property Nodes As ExplorerNodeCollection
  End Class

  ''' <summary>
  ''' Same forwarding pattern as the model service client. GetContent passes its two IDs straight
  ''' through rather than wrapping them in a request object.
  ''' </summary>
  Public NotInheritable Class ExplorerServiceClient
    Inherits ServiceClient(Of IExplorerService)
    Implements IExplorerService

    Public Function GetExplorer(ByVal req As ExplorerRequest) As ServiceResponse(Of ExplorerDTO) Implements IExplorerService.GetExplorer
      Return Me.Invoke(Function(ByVal service As IExplorerService) service.GetExplorer(req))
    End Function

    Public Function GetExplorerNodes(ByVal req As ExplorerNodesRequest) As ServiceResponse(Of ExplorerNodeCollection) Implements IExplorerService.GetExplorerNodes
      Return Me.Invoke(Function(ByVal service As IExplorerService) service.GetExplorerNodes(req))
    End Function

    Public Function GetContent(entityID As Integer, folderID As Integer) As ServiceResponse(Of ExplorerContentDTO) Implements IExplorerService.GetContent
      Return Me.Invoke(Function(ByVal service As IExplorerService) service.GetContent(entityID, folderID))
    End Function

  End Class

  ''' <summary>
  ''' One tree node. Nodes starts as an empty collection, so children can be appended directly.
  ''' HasNodes is a separate flag and is not derived from Nodes anywhere in this type.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class ExplorerNodeDTO
    <DataMember> Public Property EntityID As Integer
    <DataMember> Public Property EntityTypeID As Integer
    <DataMember> Public Property FolderID As Integer
    <DataMember> Public Property FolderIcon As String
    <DataMember> Public Property FolderName As String
    <DataMember> Public Property FileCount As Long
    <DataMember> Public Property IsFileFolder As Boolean
    <DataMember> Public Property IsHidden As Boolean
    <DataMember> Public Property IsMoveable As Boolean
    <DataMember> Public Property IsSelectable As Boolean
    <DataMember> Public Property IsTab As Boolean
    <DataMember> Public Property Role As String
    <DataMember> Public Property Expanded As Boolean
    <DataMember> Public Property HasNodes As Boolean
    <DataMember> Public Property Nodes As ExplorerNodeCollection = New ExplorerNodeCollection
  End Class

  ''' <summary>
  ''' Entries serialize as Node elements. The same type is used for the top level in ExplorerDTO and
  ''' for each node's children.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Node")>
  Public NotInheritable Class ExplorerNodeCollection
    Inherits List(Of ExplorerNodeDTO)
  End Class

End Namespace
