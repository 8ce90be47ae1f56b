' Provides a load and save pair over one StatisticsSettingsDTO.
Imports Sydatra.Services

Namespace Statistics

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IStatisticsService

      ''' <summary>
      ''' InvalidInterval is 0 and InvalidServerURL is 1.
      ''' </summary>
      Enum [Error]
         InvalidInterval
         InvalidServerURL
      End Enum

		<ServiceModel.OperationContract>
      Function LoadSettings() As ServiceResponse(Of StatisticsSettingsDTO)

		<ServiceModel.OperationContract>
      Function SaveSettings(settings As StatisticsSettingsDTO) As ServiceResponse

   End Interface

End Namespace
