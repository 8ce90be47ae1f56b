' Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace Files

	''' <summary>
	''' Client proxy for IFileService. Every call is forwarded unchanged through the base Invoke,
	''' with no checks or caching on this side.
	''' </summary>
	Public NotInheritable Class FileServiceClient
		Inherits ServiceClient(Of IFileService)
		Implements IFileService

#Region "Exported Files"

		''' <summary>
		''' Returns the files matching the given request.
		''' </summary>
		''' <param name="req">The request</param>
		''' <returns>The matching file details</returns>
		Public Function GetFileInfo(ByVal req As FileInfoRequest) As ServiceResponse(Of FileInfoCollection) Implements IFileService.GetFileInfo
			Return Invoke(Function(service) service.GetFileInfo(req))
		End Function

		''' <summary>
		''' Gets the ID of the system entity type to which all files belong.
		''' </summary>
		''' <returns>The ID of the file entity type</returns>
		Public Function GetEntityTypeID() As ServiceResponse(Of Integer?) Implements IFileService.GetEntityTypeID
			' The result is Integer?, so callers must handle a response that carries no ID.
			Return Invoke(Function(service) service.GetEntityTypeID())
		End Function

		''' <summary>
		''' Exports an existing file.
		''' </summary>
		''' <param name="fileID">The id of the file</param>
		''' <returns>The export response</returns>
		Public Function ExportFile(ByVal fileID As Integer) As ServiceResponse(Of ExportResponse) Implements IFileService.ExportFile
			Return Invoke(Function(service) service.ExportFile(fileID))
		End Function

		''' <summary>
		''' Gets the supported file type for the given extension.
		''' </summary>
		''' <param name="ext">The file extension</param>
		''' <returns>The file type</returns>
		Public Function GetFileType(ByVal ext As String) As ServiceResponse(Of FileTypeDTO) Implements IFileService.GetFileType
			' The extension is passed exactly as given, with no trimming, dot handling or case
			' change here.
			Return Invoke(Function(service) service.GetFileType(ext))
		End Function

		''' <summary>
		''' Moves the given list of files to a new repository.
		''' </summary>
		''' <param name="req">The request</param>
		''' <returns>The background task.</returns>
		Public Function MoveFiles(ByVal req As MoveFilesRequest) As ServiceResponse(Of TaskDTO) Implements IFileService.MoveFiles
			' This returns the TaskDTO of a background task, not the outcome of the move.
			Return Invoke(Function(service) service.MoveFiles(req))
		End Function

#End Region

	End Class

End Namespace
