' Defines the wire shape of an explorer folder, a list of folders, a move request, and a client
' that forwards folder and model-tree operations to the explorer model service contract. Each
' client method wraps the matching contract call in a lambda and passes it to the inherited
' Invoke. It returns the ServiceResponse that Invoke yields without inspecting or changing it.
' Folder data comes out through LoadFolder and GetFolders, and SaveFolder sends a whole
' ExplorerFolderDTO back.
Imports Sydatra.Services
Imports LorroZa.Services.Forms.Model
Imports LorroZa.Services.Explorer.Model
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports Sydatra.Services.Collections

Namespace Explorer.Model


  ''' <summary>
  ''' Serialized under the contract name ExplorerFolder rather than the class name. ID and ParentID
  ''' are nullable integers, so a folder record can travel without either value, unlike the plain
  ''' integers in MoveRequest.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services", Name:="ExplorerFolder")>
  Public NotInheritable Class ExplorerFolderDTO

    <DataMember> Public Property ID As Integer?
    <DataMember> Public Property ParentID As Integer?
    <DataMember> Public Property CustomID As String
    <DataMember> Public Property Icon As String
    <DataMember> Public Property Name As String
    <DataMember> Public Property Description As String
    <DataMember> Public Property ExpressionID As Guid?
    <DataMember> Public Property ExpressionName As String
    <DataMember> Public Property HasChildren As Boolean
    <DataMember> Public Property IsActive As Boolean
    <DataMember> Public Property IsHidden As Boolean
    <DataMember> Public Property IsTab As Boolean
    <DataMember> Public Property Form As FormDTO

  End Class

  ''' <summary>
  ''' The collection contract makes each entry serialize as an element named Folder, so callers of
  ''' GetFolders receive a flat list rather than a tree.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Folder")>
  Public NotInheritable Class ExplorerFolderCollection
    Inherits List(Of ExplorerFolderDTO)
  End Class

  Public NotInheritable Class ExplorerModelServiceClient
    Inherits ServiceClient(Of IExplorerModelService)
    Implements IExplorerModelService

    ''' <summary>
    ''' The result carries a nullable integer, so a response can arrive with no value in it.
    ''' </summary>
    Public Function AddFolder(ByVal req As AddFolderRequest) As ServiceResponse(Of Integer?) Implements IExplorerModelService.AddFolder
      Return Me.Invoke(Of ServiceResponse(Of Integer?))(Function(ByVal service As IExplorerModelService) service.AddFolder(req))
    End Function

    Public Function DeleteFolder(ByVal folderID As Integer) As ServiceResponse Implements IExplorerModelService.DeleteFolder
      Return Me.Invoke(Of ServiceResponse)(Function(ByVal service As IExplorerModelService) service.DeleteFolder(folderID))
    End Function

    Public Function LoadFolder(ByVal folderID As Integer) As ServiceResponse(Of ExplorerFolderDTO) Implements IExplorerModelService.LoadFolder
      Return Me.Invoke(Of ServiceResponse(Of ExplorerFolderDTO))(Function(ByVal service As IExplorerModelService) service.LoadFolder(folderID))
    End Function

    Public Function SaveFolder(ByVal folder As ExplorerFolderDTO) As ServiceResponse Implements IExplorerModelService.SaveFolder
      Return Me.Invoke(Of ServiceResponse)(Function(ByVal service As IExplorerModelService) service.SaveFolder(folder))
    End Function

    Public Function LoadModelTree(ByVal entTypeID As Integer) As ServiceResponse(Of ExplorerModelNodeDTO) Implements IExplorerModelService.LoadModelTree
      Return Me.Invoke(Of ServiceResponse(Of ExplorerModelNodeDTO))(Function(ByVal service As IExplorerModelService) service.LoadModelTree(entTypeID))
    End Function

    Public Function MoveFolder(ByVal req As MoveRequest) As ServiceResponse Implements IExplorerModelService.MoveFolder
      ' The type argument of Invoke is inferred here from the lambda's return type, where the
      ' methods above name it explicitly; both forms produce the same call.
      Return Me.Invoke(Function(ByVal service As IExplorerModelService) service.MoveFolder(req))
    End Function

    Public Function GetFolders(ByVal parentID As Integer) As ServiceResponse(Of ExplorerFolderCollection) Implements IExplorerModelService.GetFolders
      Return Me.Invoke(Function(ByVal service As IExplorerModelService) service.GetFolders(parentID))
    End Function

    Public Function GetFormTypes() As ServiceResponse(Of FormTypeCollection) Implements IExplorerModelService.GetFormTypes
      Return Me.Invoke(Function(ByVal service As IExplorerModelService) service.GetFormTypes())
    End Function

  End Class

  ''' <summary>
  ''' Sent by MoveFolder. SourceID and TargetID are non-nullable, so an unset ID goes over the wire
  ''' as zero, not as an absent value.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public Class MoveRequest
    <DataMember> Public Property SourceID As Integer
    <DataMember> Public Property TargetID As Integer
    <DataMember> Public Property DropType As DropType
  End Class

End Namespace
