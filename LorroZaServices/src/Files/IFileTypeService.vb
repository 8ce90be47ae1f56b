Imports System.ServiceModel
Imports Sydatra.Services

Namespace Files

	''' <summary>
	''' Service responsible for file-type information.
	''' </summary>
	''' <remarks>
	''' These file types are essentially passed 'unmodified' to the client, and are only used for UI purposes
	''' (such as icon display).
	''' </remarks>
	<ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public Interface IFileTypeService

		''' <summary>
		''' Loads a single file-type definition given its extension.
		''' </summary>
		''' <param name="ext">Name of the extension which is being loaded.</param>
		''' <returns>FileType representing the definition.</returns>
		<OperationContract()> _
		Function LoadType(ext As String) As ServiceResponse(Of FileTypeDTO)

	End Interface

End Namespace
