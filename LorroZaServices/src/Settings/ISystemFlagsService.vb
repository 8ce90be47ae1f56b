' Loads the system flags as one SystemFlagsDTO and saves them through the same DTO type.
Imports Sydatra.Services

Namespace Settings

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface ISystemFlagsService

		<ServiceModel.OperationContract>
      Function LoadSystemFlags() As ServiceResponse(Of SystemFlagsDTO)

		<ServiceModel.OperationContract>
      Function SaveSystemFlags(flags As SystemFlagsDTO) As ServiceResponse

   End Interface

End Namespace
