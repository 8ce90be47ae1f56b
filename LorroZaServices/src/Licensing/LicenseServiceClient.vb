' Gives callers a client-side ILicenseService in which every method forwards its arguments
' unchanged to the matching service operation through the base ServiceClient's Invoke, and returns
' that call's ServiceResponse as it comes back.
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace Licensing
	Public NotInheritable Class LicenseServiceClient
		Inherits ServiceClient(Of ILicenseService)
		Implements ILicenseService

#Region " Public Methods "

#Region " Import "

		''' <summary>
		''' The response carries a TaskDTO rather than license data.
		''' </summary>
		Public Function ApplyLicenses(req As ImportRequest) As ServiceResponse(Of TaskDTO) Implements ILicenseService.ApplyLicenses
			Return MyBase.Invoke(Function(service) service.ApplyLicenses(req))
		End Function

#End Region

		''' <summary>
		''' Returns a bare ServiceResponse with no payload, so success or failure is all the caller
		''' learns, as with FlushStatus.
		''' </summary>
		Public Function ClearLicense(id As Guid) As ServiceResponse Implements ILicenseService.ClearLicense
			Return MyBase.Invoke(Function(service) service.ClearLicense(id))
		End Function

		Public Function GetLicense(id As Guid) As ServiceResponse(Of LicenseDTO) Implements ILicenseService.GetLicense
			Return MyBase.Invoke(Function(service) service.GetLicense(id))
		End Function

		Public Function GetPlatformStatus() As ServiceResponse(Of LicenseStatusDTO) Implements ILicenseService.GetPlatformStatus
			Return MyBase.Invoke(Function(service) service.GetPlatformStatus())
		End Function

		Public Function GetStatus() As ServiceResponse(Of LicenseStatusCollection) Implements ILicenseService.GetStatus
			Return MyBase.Invoke(Function(service) service.GetStatus())
		End Function

		Public Function FlushStatus() As ServiceResponse Implements ILicenseService.FlushStatus
			Return MyBase.Invoke(Function(service) service.FlushStatus())
		End Function

#End Region

	End Class
End Namespace
