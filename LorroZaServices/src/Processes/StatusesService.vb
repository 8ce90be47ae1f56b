Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Processes
	''' <summary>
	''' Access and work with process status records in the system.
	''' </summary>
	Public NotInheritable Class ProcessStatusServiceClient
		Inherits ServiceClient(Of IProcessStatusService)
		Implements IProcessStatusService

		''' <summary>
		''' The ID comes back as Integer?, so check HasValue before treating it as a stored status
		''' ID.
		''' </summary>
		Public Function AddStatus(status As ProcessStatusDTO) As ServiceResponse(Of Integer?) Implements IProcessStatusService.AddStatus
			Return Me.Invoke(Function(service) service.AddStatus(status))
		End Function

		Public Function DeleteStatus(statusID As Integer) As ServiceResponse Implements IProcessStatusService.DeleteStatus
			Return Me.Invoke(Function(service) service.DeleteStatus(statusID))
		End Function

		Public Function LoadStatus(statusID As Integer) As ServiceResponse(Of ProcessStatusDTO) Implements IProcessStatusService.LoadStatus
			Return Me.Invoke(Function(service) service.LoadStatus(statusID))
		End Function

		Public Function SaveStatus(status As ProcessStatusDTO) As ServiceResponse Implements IProcessStatusService.SaveStatus
			Return Me.Invoke(Function(service) service.SaveStatus(status))
		End Function

		''' <summary>
		''' Filtering travels in ListStatusesRequest. Its InUse is a plain Boolean, so every request
		''' sends True or False and cannot leave the filter unset.
		''' </summary>
		Public Function ListStatuses(req As ListStatusesRequest) As ServiceResponse(Of ProcessStatusCollection) Implements IProcessStatusService.ListStatuses
			Return Me.Invoke(Function(service) service.ListStatuses(req))
		End Function
	End Class

	''' <summary>
	''' Define a status to use.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ProcessStatusDTO
		''' <summary>
		''' ID is nullable, so a status can be sent with no ID at all.
		''' </summary>
		<DataMember()>
		Public Property ID As Integer?

		<DataMember()>
		Public Property ProcessID As Integer

		<DataMember()>
		Public Property CustomID As String

		<DataMember()>
		Public Property Icon As String

		<DataMember()>
		Public Property Name As String

		<DataMember()>
		Public Property Description As String

		''' <summary>
		''' InUse is nullable here, so "not given" can be told apart from False. This differs from
		''' ListStatusesRequest.InUse.
		''' </summary>
		<DataMember()>
		Public Property InUse As Boolean?
	End Class

	''' <summary>
	''' A collection of statuses to use.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services",
		ItemName:="Status")>
	Public NotInheritable Class ProcessStatusCollection
		Inherits List(Of ProcessStatusDTO)
	End Class

	''' <summary>
	''' Request to list statuses.
	''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ListStatusesRequest
		''' <summary>
		''' The ID of the process to use.
		''' </summary>
		<DataMember()>
		Public Property ProcessID As Integer

		''' <summary>
		''' Return only statuses that have been used.
		''' </summary>
		<DataMember()>
		Public Property InUse As Boolean

		''' <summary>
		''' Match against the name only (partial match).
		''' </summary>
		<DataMember()>
		Public Property Keyword As String
	End Class
End Namespace
