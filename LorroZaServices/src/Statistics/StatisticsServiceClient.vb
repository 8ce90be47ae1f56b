Imports Sydatra.Services

Namespace Statistics
    
    ''' <summary>
    ''' Provides access to statistics collection.
    ''' </summary>
    
    Public NotInheritable Class StatisticsServiceClient
    Inherits ServiceClient(Of IStatisticsService)
    Implements IStatisticsService

        ''' <summary>
        ''' Loads the settings.
        ''' </summary>

        Public Function LoadSettings() As ServiceResponse(Of StatisticsSettingsDTO) Implements IStatisticsService.LoadSettings
            Return Invoke(Of ServiceResponse(Of StatisticsSettingsDTO))(Function(service) service.LoadSettings)
        End Function

        ''' <summary>
        ''' Saves the settings.
        ''' </summary>
        ''' <param name="settings">
        ''' The settings.
        ''' </param>

        Public Function SaveSettings(ByVal settings As StatisticsSettingsDTO) As ServiceResponse Implements IStatisticsService.SaveSettings
            ' Every member is sent. A DTO built with New has Enabled True, ServerURL Nothing and
            ' Interval 0, so start from LoadSettings when changing one field.
            Return Invoke(Of ServiceResponse)(Function(service) service.SaveSettings(settings))
        End Function

    End Class

End Namespace
