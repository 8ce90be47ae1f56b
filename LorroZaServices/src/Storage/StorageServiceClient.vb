' Gives callers the storage service operations through an IStorageService implementation built on
' ServiceClient. Each method hands the inherited Invoke a lambda that calls the same-named service
' operation with the caller's argument unchanged, and returns the response from Invoke as is. The
' client keeps no state of its own.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Storage
#Region " Client "

	''' <summary>Serves as the client-side interface to <see cref="IStorageService" />.</summary>
	Public NotInheritable Class StorageServiceClient
		Inherits ServiceClient(Of IStorageService)
		Implements IStorageService

		Public Function CheckRepository() As ServiceResponse Implements IStorageService.CheckRepository
			Return Me.Invoke(Function(service) service.CheckRepository())
		End Function

		Public Function LoadRepository() As ServiceResponse(Of RepositoryDTO) Implements IStorageService.LoadRepository
			Return Me.Invoke(Function(service) service.LoadRepository())
		End Function

		Public Function SaveRepository(repo As RepositoryDTO) As ServiceResponse Implements IStorageService.SaveRepository
			Return Me.Invoke(Function(service) service.SaveRepository(repo))
		End Function

		''' <summary>
		''' The response carries a TaskDTO rather than the packed content.
		''' </summary>
		Public Function PackFiles(req As PackFilesRequest) As ServiceResponse(Of TaskDTO) Implements IStorageService.PackFiles
			Return Me.Invoke(Function(service) service.PackFiles(req))
		End Function

		''' <summary>
		''' Like PackFiles, this returns a TaskDTO, but the request names a folder.
		''' </summary>
		Public Function PackFolder(req As PackFolderRequest) As ServiceResponse(Of TaskDTO) Implements IStorageService.PackFolder
			Return Me.Invoke(Function(service) service.PackFolder(req))
		End Function

		''' <summary>
		''' The response payload is an Integer.
		''' </summary>
		Public Function ReplaceFile(req As ReplaceRequest) As ServiceResponse(Of Integer) Implements IStorageService.ReplaceFile
			Return Me.Invoke(Function(service) service.ReplaceFile(req))
		End Function

	End Class

#End Region

End Namespace
