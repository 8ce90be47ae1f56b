' Implements ILicensingService on the client side by routing each call through the base
' ServiceClient's Invoke with a lambda that calls the same-named service operation. The class
' holds no state and adds no checks, so arguments pass through unchanged and responses come back
' exactly as the service returns them.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Licensing
	Public NotInheritable Class LicensingServiceClient
		Inherits ServiceClient(Of ILicensingService)
		Implements ILicensingService

#Region " Public Methods "

		Public Function GetGenerateURL() As ServiceResponse(Of String) Implements ILicensingService.GetGenerateURL
			Return MyBase.Invoke(Function(service) service.GetGenerateURL())
		End Function

		Public Function GetReleaseURL() As ServiceResponse(Of String) Implements ILicensingService.GetReleaseURL
			Return MyBase.Invoke(Function(service) service.GetReleaseURL())
		End Function

		Public Function GetReserveURL() As ServiceResponse(Of String) Implements ILicensingService.GetReserveURL
			Return MyBase.Invoke(Function(service) service.GetReserveURL())
		End Function

		Public Function CanReserve() As ServiceResponse(Of Boolean) Implements ILicensingService.CanReserve
			Return MyBase.Invoke(Function(service) service.CanReserve())
		End Function

		Public Function Release() As ServiceResponse Implements ILicensingService.Release
			Return MyBase.Invoke(Function(service) service.Release())
		End Function

		Public Function Reserve() As ServiceResponse Implements ILicensingService.Reserve
			Return MyBase.Invoke(Function(service) service.Reserve())
		End Function

		Public Function GetLicenseKey() As ServiceResponse(Of String) Implements ILicensingService.GetLicenseKey
			Return MyBase.Invoke(Function(service) service.GetLicenseKey())
		End Function

		''' <summary>
		''' licenseKey is captured by the lambda and sent as given, with no validation at this
		''' layer.
		''' </summary>
		Public Function SetLicenseKey(licenseKey As String) As ServiceResponse Implements ILicensingService.SetLicenseKey
			Return MyBase.Invoke(Function(service) service.SetLicenseKey(licenseKey))
		End Function

		''' <summary>
		''' LoadSettings and SaveSettings exchange the same LicensingSettingsDTO, so a caller can
		''' load it, edit it and send it back.
		''' </summary>
		Public Function LoadSettings() As ServiceResponse(Of LicensingSettingsDTO) Implements ILicensingService.LoadSettings
			Return MyBase.Invoke(Function(service) service.LoadSettings())
		End Function

		Public Function SaveSettings(settings As LicensingSettingsDTO) As ServiceResponse Implements ILicensingService.SaveSettings
			Return MyBase.Invoke(Function(service) service.SaveSettings(settings))
		End Function

		Public Function GetRecentEvent() As ServiceResponse(Of LicensingEventDTO) Implements ILicensingService.GetRecentEvent
			Return MyBase.Invoke(Function(service) service.GetRecentEvent())
		End Function

		''' <summary>
		''' Like ApplyLicenses on the license client, this returns a TaskDTO in its response rather
		''' than license data.
		''' </summary>
		Public Function UpdateLicenses() As ServiceResponse(Of TaskDTO) Implements ILicensingService.UpdateLicenses
			Return MyBase.Invoke(Function(service) service.UpdateLicenses())
		End Function

#End Region

	End Class
End Namespace
