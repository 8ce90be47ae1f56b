' License Manager tile in the System group. On UpdateState it checks the licensing service first
' and then the license statuses, turning each problem it finds into a tile notification.
Imports LorroZa.Services.Licensing


Namespace Tiles
	Public Class LicenseManagerTile
		Inherits ModuleTile

		#Region "Fields"
		Private _licenseService As ILicenseService = New LicenseServiceClient
		Private _licensingService As ILicensingService = New LicensingServiceClient
		#End Region

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "wax_seal.png"
			MyBase.Label = "License Manager"
			MyBase.Description = My.Resources.Resources.Module_LicenseManager_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("licenses", "PDJS.Manage.Licenses.LicensesModule")
		End Sub

		''' <summary>
		''' The status check runs only after the licensing service reports success, so at most one
		''' failure notification is added per call; the result of IsLicenseOk is discarded.
		''' </summary>
		Public Overrides Sub UpdateState()
			If IsLicenseServiceOk() Then
				IsLicenseOk()
			End If
		End Sub

		#End Region

		#Region "Methods"
		Private Function IsLicenseOk() As Boolean
			Dim response = _licenseService.GetStatus()

			If response.HasError Then
				MyBase.AddNotification("Could not retrieve license status. Error: {0}", response.Error.Message)
				Return False
			End If

			Dim statuses As LicenseStatusCollection = response.Data

			' Counts entries whose IsValid is False; for example, five statuses with two invalid
			' give 2, and the notification reports 2 license(s).
			Dim count = statuses.Where(Function(i) i.IsValid = False).Count

			If count > 0 Then
				MyBase.AddNotification("Detected {0} license(s) in an invalid state.", count)
				Return False
			End If

			Return True
		End Function

		Private Function IsLicenseServiceOk() As Boolean
			Dim response = _licensingService.GetRecentEvent()

			' OrElse stops at HasError, so Data is read only from a response without an error.
			If response.HasError OrElse Not response.Data.Success Then
				MyBase.AddNotification("Connection to License Server Failed.")
				Return False
			End If

			Return True
		End Function
		#End Region
	End Class
End Namespace
