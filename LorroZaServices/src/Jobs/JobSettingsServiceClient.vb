' Services
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Jobs

	''' <summary>
	''' Client proxy for IJobSettingsService. Each method only forwards its arguments through the
	''' base Invoke and returns the service response as is.
	''' </summary>
	Public NotInheritable Class JobSettingsServiceClient
		Inherits ServiceClient(Of IJobSettingsService)
		Implements IJobSettingsService

#Region "Settings"

		''' <summary>
		''' Loads the current job settings.
		''' </summary>
		''' <returns>The current job settings</returns>
		Public Function LoadSettings() As ServiceResponse(Of JobSettingsDTO) Implements IJobSettingsService.LoadSettings
			Return Invoke(Function(service) service.LoadSettings())
		End Function

		''' <summary>
		''' Saves the given job settings.
		''' </summary>
		''' <param name="settings">The job settings</param>
		Public Function SaveSettings(ByVal settings As JobSettingsDTO) As ServiceResponse Implements IJobSettingsService.SaveSettings
			Return Invoke(Function(service) service.SaveSettings(settings))
		End Function

#End Region

#Region "Expressions"

		''' <summary>
		''' Loads all the saved Cron expressions.
		''' </summary>
		''' <returns>The cron expressions</returns>
		Public Function LoadExpressions() As ServiceResponse(Of JobExpressionCollection) Implements IJobSettingsService.LoadExpressions
			Return Invoke(Function(service) service.LoadExpressions())
		End Function

		''' <summary>
		''' Overwrites the currently saved Cron expressions with the given ones.
		''' </summary>
		''' <param name="expressions">The expressions that should be saved</param>
		Public Function SaveExpressions(ByVal expressions As JobExpressionCollection) As ServiceResponse Implements IJobSettingsService.SaveExpressions
			' The whole collection goes to the service in one call, so pass the complete set of
			' expressions, not just the changed ones.
			Return Invoke(Function(service) service.SaveExpressions(expressions))
		End Function

		''' <summary>
		''' Validates a given Cron expression.
		''' </summary>
		''' <param name="expression">The expression</param>
		''' <returns>The validation result</returns>
		Public Function ValidateExpression(ByVal expression As String) As ServiceResponse(Of String) Implements IJobSettingsService.ValidateExpression
			' The expression is sent unchecked; any judgement of its syntax comes back from the
			' service in the String result.
			Return Invoke(Function(service) service.ValidateExpression(expression))
		End Function

		''' <summary>
		''' Get the next occurrences for the given Cron expression.
		''' </summary>
		''' <param name="expression">The expression</param>
		''' <param name="count">The number of occurrences</param>
		''' <returns>The next occurrences</returns>
		Public Function GetFireTimes(ByVal expression As String, ByVal count As Integer) As ServiceResponse(Of DateCollection) Implements IJobSettingsService.GetFireTimes
			' The count is not checked here, so zero or negative values reach the service
			' unchanged.
			Return Invoke(Function(service) service.GetFireTimes(expression, count))
		End Function

#End Region

	End Class

End Namespace
