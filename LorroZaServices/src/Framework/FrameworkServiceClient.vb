' Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Framework

	''' <summary>
	''' Client proxy for IFrameworkService. Each call goes straight through the base Invoke.
	''' </summary>
	Public NotInheritable Class FrameworkServiceClient
		Inherits ServiceClient(Of IFrameworkService)
		Implements IFrameworkService

#Region "Framework"

		''' <summary>
		''' Loads the basic framework data.
		''' </summary>
		''' <returns>The loaded data</returns>
		Public Function GetFrameworkData() As ServiceResponse(Of FrameworkDTO) Implements IFrameworkService.GetFrameworkData
			Return Invoke(Function(service) service.GetFrameworkData())
		End Function

#End Region

#Region "Theme"

		''' <summary>
		''' Loads the saved login theme.
		''' </summary>
		''' <returns>The login theme</returns>
		Public Function LoadLoginTheme() As ServiceResponse(Of LoginThemeDTO) Implements IFrameworkService.LoadLoginTheme
			Return Invoke(Function(service) service.LoadLoginTheme())
		End Function

		''' <summary>
		''' Saves the given login theme.
		''' </summary>
		''' <param name="theme">The theme to save</param>
		Public Function SaveLoginTheme(ByVal theme As LoginThemeDTO) As ServiceResponse Implements IFrameworkService.SaveLoginTheme
			' The theme is sent as given, so callers build the full LoginThemeDTO themselves.
			Return Invoke(Function(service) service.SaveLoginTheme(theme))
		End Function

#End Region

	End Class

End Namespace
