' Forwards resource folder operations to an IResourceFolderService instance obtained through the
' inherited Invoke. Each method captures its arguments in a lambda, calls the matching service
' member, and returns Invoke's response unchanged. Single-folder reads and writes use FolderDTO,
' while listings come back as FolderCollection or ResourceTreeNodeCollection. The client holds no
' fields, so calls are independent.
Imports Sydatra.Services

Namespace Resources
	
	Public NotInheritable Class ResourceFolderServiceClient
		Inherits ServiceClient(Of IResourceFolderService)
		Implements IResourceFolderService

		Public Function AddFolder(folder as FolderDTO) As ServiceResponse(Of Nullable(Of Guid)) Implements IResourceFolderService.AddFolder
			Return [Invoke](Of ServiceResponse(Of Nullable(Of Guid)))(Function(ByVal service As IResourceFolderService) service.AddFolder([folder]))
		End Function

		''' <summary>
		''' parentId is nullable and is passed through as is, including Nothing; what Nothing
		''' selects is left to the service.
		''' </summary>
		Public Function GetFolders(parentId as Nullable(Of Guid)) As ServiceResponse(Of FolderCollection) Implements IResourceFolderService.GetFolders
			Return [Invoke](Of ServiceResponse(Of FolderCollection))(Function(ByVal service As IResourceFolderService) service.GetFolders(parentId))
		End Function

		''' <summary>
		''' Unlike GetFolders, this takes a required Guid, yet it also returns a FolderCollection
		''' rather than a single folder.
		''' </summary>
		Public Function GetFolderPath(folderId as Guid) As ServiceResponse(Of FolderCollection) Implements IResourceFolderService.GetFolderPath
			Return [Invoke](Of ServiceResponse(Of FolderCollection))(Function(ByVal service As IResourceFolderService) service.GetFolderPath(folderId))
		End Function

		Public Function GetTreeNodes(req as TreeNodeRequest) As ServiceResponse(Of ResourceTreeNodeCollection) Implements IResourceFolderService.GetTreeNodes
			Return [Invoke](Of ServiceResponse(Of ResourceTreeNodeCollection))(Function(ByVal service As IResourceFolderService) service.GetTreeNodes(req))
		End Function

		Public Function LoadFolder(folderId as Guid) As ServiceResponse(Of FolderDTO) Implements IResourceFolderService.LoadFolder
			Return [Invoke](Of ServiceResponse(Of FolderDTO))(Function(ByVal service As IResourceFolderService) service.LoadFolder(folderId))
		End Function

		Public Function SaveFolder(folder as FolderDTO) As ServiceResponse Implements IResourceFolderService.SaveFolder
			Return [Invoke](Of ServiceResponse)(Function(ByVal service As IResourceFolderService) service.SaveFolder([folder]))
		End Function

	End Class


End Namespace
