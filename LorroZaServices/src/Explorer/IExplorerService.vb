Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Explorer

  ''' <summary>
  ''' Changing this namespace changes the XML namespace of the contract's messages, and existing
  ''' clients stop matching.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IExplorerService

    ''' <summary>
    ''' No starting value is given, so EntityNotFound is 0, which is also the default of the type.
    ''' An unset Error therefore reads as EntityNotFound.
    ''' </summary>
    Enum [Error]
      EntityNotFound
      EntityNotAccessible
      EntityNotActive
      EntityInRecycleBin
      FolderNotFound
    End Enum

    ''' <summary>
    ''' Gets the full explorer view for a specific entity. The entire tree is loaded.
    ''' </summary>
    <OperationContract()>
    Function GetExplorer(req As ExplorerRequest) As ServiceResponse(Of ExplorerDTO)

    ''' <summary>
    ''' Gets a subset of the nodes in the explorer tree.
    ''' </summary>
    <OperationContract()>
    Function GetExplorerNodes(req As ExplorerNodesRequest) As ServiceResponse(Of ExplorerNodeCollection)

    ''' <summary>
    ''' Gets the folder and entity content within a specific folder.
    ''' </summary>
    <OperationContract()>
    Function GetContent(entityID As Integer, folderID As Integer) As ServiceResponse(Of ExplorerContentDTO)

  End Interface

End Namespace
