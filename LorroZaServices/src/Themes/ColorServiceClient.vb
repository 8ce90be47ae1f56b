' Gives callers the color service operations through an IColorService implementation built on
' ServiceClient. Each method passes its argument unchanged to the same-named operation through the
' inherited Invoke and returns that response. Custom colors are handled one at a time: add, save
' or load by a String ID, with deletion taking a batch of IDs. Branding colors are loaded and
' saved only as a whole BrandingColorCollection. Both kinds support export and import.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports System

Namespace Themes
#Region " Client "

	''' <summary>Serves as the client-side interface for <see cref="IColorService" />.</summary>
	Public NotInheritable Class ColorServiceClient
		Inherits ServiceClient(Of IColorService)
		Implements IColorService

		Public Function AddCustomColor(color As CustomColorDTO) As ServiceResponse Implements IColorService.AddCustomColor
			Return Me.Invoke(Function(service) service.AddCustomColor(color))
		End Function

		''' <summary>
		''' IDs are Strings, matching CustomColorDTO.ID.
		''' </summary>
		Public Function DeleteCustomColors(colorIDs As StringCollection) As ServiceResponse Implements IColorService.DeleteCustomColors
			Return Me.Invoke(Function(service) service.DeleteCustomColors(colorIDs))
		End Function

		Public Function GetCustomColors() As ServiceResponse(Of CustomColorCollection) Implements IColorService.GetCustomColors
			Return Me.Invoke(Function(service) service.GetCustomColors())
		End Function

		Public Function LoadCustomColor(colorID As String) As ServiceResponse(Of CustomColorDTO) Implements IColorService.LoadCustomColor
			Return Me.Invoke(Function(service) service.LoadCustomColor(colorID))
		End Function

		Public Function SaveCustomColor(color As CustomColorDTO) As ServiceResponse Implements IColorService.SaveCustomColor
			Return Me.Invoke(Function(service) service.SaveCustomColor(color))
		End Function

		''' <summary>
		''' The payload is an ExportResponse. This client does not read it.
		''' </summary>
		Public Function ExportCustomColors() As ServiceResponse(Of ExportResponse) Implements IColorService.ExportCustomColors
			Return Me.Invoke(Function(service) service.ExportCustomColors())
		End Function

		''' <summary>
		''' The path string is passed through without any check in this client.
		''' </summary>
		Public Function ImportCustomColors(filePath As String) As ServiceResponse Implements IColorService.ImportCustomColors
			Return Me.Invoke(Function(service) service.ImportCustomColors(filePath))
		End Function

		Public Function LoadBrandingColors() As ServiceResponse(Of BrandingColorCollection) Implements IColorService.LoadBrandingColors
			Return Me.Invoke(Function(service) service.LoadBrandingColors())
		End Function

		''' <summary>
		''' The whole dictionary is sent in one call. There is no per-color save for branding
		''' colors.
		''' </summary>
		Public Function SaveBrandingColors(colors As BrandingColorCollection) As ServiceResponse Implements IColorService.SaveBrandingColors
			Return Me.Invoke(Function(service) service.SaveBrandingColors(colors))
		End Function

		Public Function ExportBrandingColors() As ServiceResponse(Of ExportResponse) Implements IColorService.ExportBrandingColors
			Return Me.Invoke(Function(service) service.ExportBrandingColors())
		End Function

		Public Function ImportBrandingColors(filePath As String) As ServiceResponse Implements IColorService.ImportBrandingColors
			Return Me.Invoke(Function(service) service.ImportBrandingColors(filePath))
		End Function

	End Class

#End Region

End Namespace
