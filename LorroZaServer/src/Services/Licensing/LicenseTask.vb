Imports LorroZa.Core.Canvas
Imports LorroZa.Core.DataTags
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Licensing
Imports LorroZa.Core.Security
Imports Sydatra.Core.Licensing

Namespace Services.Licensing


	''' <summary>
	''' Defines a server task that works with licenses.
	''' </summary>
	Friend MustInherit Class LicenseTask
		Inherits Sydatra.Server.Services.Tasks.ServiceTask

#Region " Constructors "

		Protected Sub New()
		End Sub

#End Region

#Region " Methods "

		''' <summary>
		''' Applies a license from the given XML.
		''' </summary>
		''' <param name="xml">The license in XML format.</param>
		''' <param name="lic">The applied license, if successful.</param>
		''' <param name="validate">True to validate the license for compliance.</param>
		''' <param name="addEvent">True to add a licensing event for errors.</param>
		''' <returns>
		''' True if the license was applied successfully.
		''' </returns>
		Protected Function TryApplyLicense(ByVal xml As String, ByRef lic As License, Optional ByVal validate As Boolean = True, Optional ByVal addEvent As Boolean = False) As Boolean
			' Cleared first so a throw from License.Create leaves Nothing. The unknown-product and
			' expired paths return False with lic still holding the created license.
			lic = Nothing
			Dim error1 As Exception = Nothing
			Try

				'Apply the license.
				lic = License.Create(xml)
				Dim prod As Product = ProductRegistry.GetProduct(lic.Product.ID)
				' These two failures only add a warning and return at once, so they never reach
				' the licensing event below. Only exceptions are recorded as events.
				If prod Is Nothing Then
					AddWarn("Product not found: {0}", lic.Product.Name)
					Return False
				ElseIf lic.IsExpired Then
					AddWarn("License has already expired.")
					Return False
				Else

					'Validate compliance.
					If validate Then ComplianceValidator.Validate(lic)

					'Apply the license.
					prod.ApplyLicense(lic)
					Return True
				End If
			Catch ex As Exception
				Log.Warn("Failed to apply license.", ex)
				' The message shows just the exception text. The full exception goes to the log
				' and, when requested, to the event.
				AddMessage(CreateError("Failed to apply license:").AddError(ex.Message))
				error1 = ex
			End Try

			' A data session is opened only for this write. It is disposed as soon as the event is
			' added.
			If addEvent AndAlso error1 IsNot Nothing Then
				Using New Sydatra.Data.DataSession
					LicensingEvent.AddError(error1, "Failed to apply license.", Nothing)
				End Using
			End If
			Return False
		End Function

		''' <summary>
		''' Inspects a license from the given XML.
		''' </summary>
		''' <param name="xml">The license in XML format.</param>
		''' <param name="lic">The inspected license, if successful.</param>
		''' <param name="addEvent">True to add a licensing event for errors.</param>
		''' <returns>
		''' True if the license was inspected.
		''' </returns>
		Protected Function TryInspectLicense(ByVal xml As String, ByRef lic As License, Optional ByVal addEvent As Boolean = False) As Boolean
			' Unlike TryApplyLicense, lic is not cleared here. If Inspect throws, lic keeps
			' whatever the caller passed in.
			Dim error1 As Exception = Nothing
			Try

				'Inspect the license.
				lic = License.Inspect(xml)
				Return True
			Catch ex As Exception
				Log.Warn("Failed to inspect license.", ex)
				AddMessage(CreateError("Failed to inspect license:").AddError(ex.Message))
				error1 = ex
			End Try

			If addEvent AndAlso error1 IsNot Nothing Then
				Using New Sydatra.Data.DataSession
					LicensingEvent.AddError(error1, "Failed to inspect license.", Nothing)
				End Using
			End If
			Return False
		End Function

		''' <summary>
		''' Updates the license data entity.
		''' </summary>
		''' <param name="lic">The current license.</param>
		''' <param name="xml">The license in XML format.</param>
		Protected Sub UpdateLicenseData(ByVal lic As License, ByVal xml As String)
			Dim data As LicenseData = LicenseData.Load(lic.Product.ID)
			If data Is Nothing Then
				FailTask("License data not found.")
			End If

			' The dates and raw XML are taken from the license as given, and the record is then
			' marked active.
			data.Issued = lic.Issued
			data.Expiration = lic.Expiration
			data.SetStringContent(xml)
			data.SetStatus(LicenseStatus.Active, Nothing)
		End Sub

#End Region

	End Class

End Namespace
