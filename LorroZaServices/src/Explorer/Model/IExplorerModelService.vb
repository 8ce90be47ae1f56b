Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Namespace Explorer.Model
  ''' <summary>
  ''' Provides a set of methods for managing domain configuration details related to the standard explorer.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IExplorerModelService

#Region " Folder SERVICES "

    ''' <summary>
    ''' Blank lines only group the members. Numbering runs unbroken from InvalidCustomID = 0 to
    ''' ParentIsTab = 13, so adding a member mid-list shifts every later value. For example,
    ''' FolderNotFound would move from 7 to 8.
    ''' </summary>
    Enum [Error]
      InvalidCustomID
      InvalidDescription
      InvalidIcon
      InvalidName

      InvalidExtension
      InvalidDocumentType

      EntityTypeNotFound
      FolderNotFound
      FolderInUse

      DocTypeNotFound
      DocTypeNotAllowed

      FormTypeNotFound
      ExpressionNotFound

      ''' <summary>
      ''' ParentIsTab is last at 13. Members appended after it leave all earlier values unchanged.
      ''' </summary>
      ParentIsTab

    End Enum

    ''' <summary>
    ''' Adds a new folder.
    ''' </summary>
    <OperationContract()>
    Function AddFolder(req As AddFolderRequest) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes a folder.
    ''' </summary>
    <OperationContract()>
    Function DeleteFolder(folderID As Integer) As ServiceResponse

    ''' <summary>
    ''' Loads a folder for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadFolder(folderID As Integer) As ServiceResponse(Of ExplorerFolderDTO)

    ''' <summary>
    ''' Saves changes to a folder.
    ''' </summary>
    <OperationContract()>
    Function SaveFolder(folder As ExplorerFolderDTO) As ServiceResponse

#End Region

#Region " Model SERVICES "

    ''' <summary>
    ''' Loads the explorer model tree for an entity type.
    ''' </summary>
    <OperationContract()>
    Function LoadModelTree(entTypeID As Integer) As ServiceResponse(Of ExplorerModelNodeDTO)

    ''' <summary>
    ''' Moves the selected folder before, after, or into the specified target folder.
    ''' </summary>
    <OperationContract()>
    Function MoveFolder(req As MoveRequest) As ServiceResponse

    ''' <summary>
    ''' Gets the list of folders that exist within the identified folder.
    ''' </summary>
    <OperationContract()>
    Function GetFolders(parentID As Integer) As ServiceResponse(Of ExplorerFolderCollection)

    ''' <summary>
    ''' Gets a list of the available form types.
    ''' </summary>
    <OperationContract()>
    Function GetFormTypes() As ServiceResponse(Of FormTypeCollection)

#End Region

  End Interface
End Namespace
