' Reads the maintenance settings as one DTO, while the message, the user list, the schedule and
' disabling are each changed by a separate call.
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Settings

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IMaintenanceService

		<ServiceModel.OperationContract>
      Function GetSettings() As ServiceResponse(Of MaintenaceSettingsDTO)

		<ServiceModel.OperationContract>
      Function SetMessage(message As String) As ServiceResponse

		''' <summary>
		''' User IDs here are Integers, the same type IUserService uses for users.
		''' </summary>
		<ServiceModel.OperationContract>
      Function AddUsers(userIDs As IntegerCollection) As ServiceResponse

		<ServiceModel.OperationContract>
      Function RemoveUsers(userIDs As IntegerCollection) As ServiceResponse

		<ServiceModel.OperationContract>
      Function Schedule(req As ScheduleRequest) As ServiceResponse

		<ServiceModel.OperationContract>
      Function Disable() As ServiceResponse

   End Interface

End Namespace
