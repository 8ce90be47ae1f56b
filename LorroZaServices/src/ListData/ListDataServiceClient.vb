' Client-side implementation of IListDataService that hands each DeleteRequest, unchanged, to the
' matching service operation through the inherited Invoke.
Imports Sydatra.Services

Namespace ListData

	Public NotInheritable Class ListDataServiceClient
		Inherits ServiceClient(Of IListDataService)
		Implements IListDataService

		Private Function DeleteRows(req As DeleteRequest) As ServiceResponse(Of Nullable(Of Guid)) Implements IListDataService.DeleteRows
			Return Invoke(Function(service) service.DeleteRows(req))
		End Function

	End Class

End Namespace
