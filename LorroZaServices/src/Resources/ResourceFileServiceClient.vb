' Forwards resource file operations to an IResourceFileService instance supplied by the inherited
' Invoke. Every method wraps one service call in a lambda and returns Invoke's response as is.
' AddFile, LoadFile and the metadata pair work on general file DTOs, while AddTextFile,
' LoadTextFile and SaveTextFile use their own text DTOs. No fields are kept, so calls carry no
' state between them.
Imports Sydatra.Services

Namespace Resources
	
	Public NotInheritable Class ResourceFileServiceClient
		Inherits ServiceClient(Of IResourceFileService)
		Implements IResourceFileService

		''' <summary>
		''' Both the file DTO and the DuplicateFileMode are forwarded as given. The response holds a
		''' nullable Guid, so a caller must handle a missing value.
		''' </summary>
		Public Function AddFile(file As AddFileDTO, mode As DuplicateFileMode) As ServiceResponse(Of Nullable(Of Guid)) Implements IResourceFileService.AddFile
			Return [Invoke](Of ServiceResponse(Of Nullable(Of Guid)))(Function(ByVal service As IResourceFileService) service.AddFile([file], mode))
		End Function

		''' <summary>
		''' LoadFile is overloaded: this one looks up by Guid, the next by path string, and both
		''' yield a LoadFileDTO.
		''' </summary>
		Public Function LoadFile(fileID as Guid) As ServiceResponse(Of LoadFileDTO) Implements IResourceFileService.LoadFile
			Return [Invoke](Of ServiceResponse(Of LoadFileDTO))(Function(ByVal service As IResourceFileService) service.LoadFile(fileID))
		End Function

		Public Function LoadFile(path as String) As ServiceResponse(Of LoadFileDTO) Implements IResourceFileService.LoadFile
			Return [Invoke](Of ServiceResponse(Of LoadFileDTO))(Function(ByVal service As IResourceFileService) service.LoadFile(path))
		End Function

		Public Function LoadFileMetadata(fileID as Guid) As ServiceResponse(Of FileMetadataDTO) Implements IResourceFileService.LoadFileMetadata
			Return [Invoke](Of ServiceResponse(Of FileMetadataDTO))(Function(ByVal service As IResourceFileService) service.LoadFileMetadata(fileID))
		End Function

		Public Function SaveFileMetadata(file as FileMetadataDTO) As ServiceResponse Implements IResourceFileService.SaveFileMetadata
			Return [Invoke](Of ServiceResponse)(Function(ByVal service As IResourceFileService) service.SaveFileMetadata([file]))
		End Function

		Public Function AddTextFile(file As AddTextFileDTO, mode As DuplicateFileMode) As ServiceResponse(Of Nullable(Of Guid)) Implements IResourceFileService.AddTextFile
			Return [Invoke](Of ServiceResponse(Of Nullable(Of Guid)))(Function(ByVal service As IResourceFileService) service.AddTextFile([file], mode))
		End Function

		Public Function LoadTextFile(fileID as Guid) As ServiceResponse(Of LoadTextFileDTO) Implements IResourceFileService.LoadTextFile
			Return [Invoke](Of ServiceResponse(Of LoadTextFileDTO))(Function(ByVal service As IResourceFileService) service.LoadTextFile(fileID))
		End Function

		Public Function SaveTextFile(file as SaveTextFileDTO) As ServiceResponse Implements IResourceFileService.SaveTextFile
			Return [Invoke](Of ServiceResponse)(Function(ByVal service As IResourceFileService) service.SaveTextFile([file]))
		End Function

	End Class


End Namespace
