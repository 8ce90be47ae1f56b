' Client-side implementation of IFileTypeService whose single operation forwards its extension
' argument unchanged through the inherited Invoke helper.
Imports Sydatra.Services

Namespace Files

	Public NotInheritable Class FileTypeServiceClient
		Inherits ServiceClient(Of IFileTypeService)
		Implements IFileTypeService

		Private Function LoadType(ext As String) As ServiceResponse(Of FileTypeDTO) Implements IFileTypeService.LoadType
			Return Invoke(Function(service) service.LoadType(ext))
		End Function
	End Class

End Namespace
