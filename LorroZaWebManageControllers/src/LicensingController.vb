' Exposes the licensing service to the management client with one action per service call, and
' keeps no state beyond the ILicensingService client in its field. Every action checks HasError
' and hands the error to RuleViolationManager. The query actions wrap response.Data in a
' one-property JSON object named value, url, licenseKey or event. Reserve, Release and
' SetLicenseKey answer only with 200 OK. UpdateLicenses returns the TaskID of the work it starts.
Imports System.Net
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Licensing
Imports LorroZa.Web.Manage.Modules.Licensing

Public Class LicensingController
	Inherits ManageAreaController

	Private _licensingService As ILicensingService = New LicensingServiceClient()

	<HttpGet>
	Public Function CanReserve() As ActionResult
		Dim response = _licensingService.CanReserve()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' The client reads CanReserve's answer from the property named value.
		Return JsonNetResult.GetResult(New With {.value = response.Data})
	End Function

	<HttpGet>
	Public Function GetGenerateUrl() As ActionResult
		Dim response = _licensingService.GetGenerateURL()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' The generate, release and reserve URL actions all share the property name url, so the
		' client tells them apart only by the route it called.
		Return JsonNetResult.GetResult(New With {.url = response.Data})
	End Function

	<HttpGet>
	Public Function GetLicenseKey(ByVal licenseKey As String) As ActionResult
		Dim response = _licensingService.GetLicenseKey()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return JsonNetResult.GetResult(New With {.licenseKey = response.Data})
	End Function

	<HttpGet>
	Public Function GetRecentEvent() As ActionResult
		Dim response = _licensingService.GetRecentEvent()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' The service's event is mapped to LicensingEventUIO before it is serialized, so the
		' client receives the UI shape rather than the service DTO.
		Dim uio = Mapper.Map(Of LicensingEventUIO)(response.Data)
		' Event is a Visual Basic keyword, so the property name is written in brackets. The
		' serialized name is still event.
		Return JsonNetResult.GetResult(New With {.[event] = uio})
	End Function

	<HttpGet>
	Public Function GetReleaseUrl() As ActionResult
		Dim response = _licensingService.GetReleaseURL()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return JsonNetResult.GetResult(New With {.url = response.Data})
	End Function

	<HttpGet>
	Public Function GetReserveUrl() As ActionResult
		Dim response = _licensingService.GetReserveURL()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return JsonNetResult.GetResult(New With {.url = response.Data})
	End Function

	<HttpGet>
	Public Function Release() As ActionResult
		Dim response = _licensingService.Release()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpGet>
	Public Function Reserve() As ActionResult
		Dim response = _licensingService.Reserve()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' A success carries no body; the status code alone reports it.
		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpPost>
	Public Function SetLicenseKey(ByVal licenseKey As String) As ActionResult
		Dim response = _licensingService.SetLicenseKey(licenseKey)
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		Return New HttpStatusCodeResult(HttpStatusCode.OK)
	End Function

	<HttpPost>
	Public Function UpdateLicenses() As ActionResult
		Dim response = _licensingService.UpdateLicenses()
		If response.HasError Then
			RuleViolationManager.Throw(response.Error)
		End If

		' Unlike the other actions, this one returns a TaskStart carrying the TaskID, so the
		' response holds only a handle to the started update and not its outcome.
		Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
	End Function

End Class
