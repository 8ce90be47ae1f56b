' Sets out the resource-folder contract: folders keyed by Guid are added, loaded and saved one at
' a time, and are listed as children of a parent, as the path to a folder, or as tree nodes.
Imports Sydatra.Services
Imports Sydatra.Services.Contracts

Namespace Resources

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IResourceFolderService

      Enum [Error]
         InvalidName
         InvalidDescription
         FolderNotFound
         ParentNotFound
      End Enum

      <ServiceModel.OperationContract>
      Function AddFolder(folder As FolderDTO) As ServiceResponse(Of Guid?)

      <ServiceModel.OperationContract>
      Function LoadFolder(folderID As Guid) As ServiceResponse(Of FolderDTO)

      <ServiceModel.OperationContract>
      Function SaveFolder(folder As FolderDTO) As ServiceResponse

      ''' <summary>
      ''' parentID is a nullable Guid, so a caller can pass no parent at all.
      ''' </summary>
      <ServiceModel.OperationContract>
      Function GetFolders(parentID As Guid?) As ServiceResponse(Of FolderCollection)

      <ServiceModel.OperationContract>
      Function GetFolderPath(folderID As Guid) As ServiceResponse(Of FolderCollection)

      <ServiceModel.OperationContract>
      Function GetTreeNodes(req As TreeNodeRequest) As ServiceResponse(Of ResourceTreeNodeCollection)

	End Interface

End Namespace
