Imports System.ServiceModel
Imports Sydatra.Services

Namespace ListData

	''' <summary>
	''' Service responsible for list data management.
	''' </summary>
	<ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public Interface IListDataService

		''' <summary>
		''' Reserved.
		''' </summary>
		Enum [Error]
			''' <summary>
			''' Nested in the service interface, so code names it
			''' IListDataService.Error.LicenseReadOnly. As the first member its underlying value is
			''' zero.
			''' </summary>
			LicenseReadOnly
		End Enum

		''' <summary>
		''' Deletes one or more rows in a specific list.
		''' </summary>
		''' <param name="req">Request detailing which rows we want to delete.</param>
		''' <returns>Null if successful, otherwise a GUID linking to an error log. Check the Id property of the returned ServiceResponse for more information.</returns>
		<OperationContract()>
		Function DeleteRows(req As DeleteRequest) As ServiceResponse(Of Guid?)

	End Interface

End Namespace
