' Manages sync settings and syncing of users and groups. Settings records keyed by Guid are
' created by NewSettings with no argument, then added, loaded, saved and deleted. Each sync call,
' whether for one Integer ID or for all, returns a TaskDTO.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

Namespace Security

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface ISyncService

      ''' <summary>
      ''' Values run from 0 (SettingsNotFound) to 15 (InvalidUserDepartment) in declaration order.
      ''' </summary>
      Enum [Error]
         SettingsNotFound
         SettingsInUse
         InvalidDomainName
         InvalidHostName
         InvalidUsername
         InvalidGroupFilter
         InvalidGroupDescription
         InvalidGroupMember
         InvalidUserFilter
         InvalidUserAccount
         InvalidUserDescription
         InvalidUserEmail
         InvalidUserFirstName
         InvalidUserLastName
         InvalidUserTitle
         InvalidUserDepartment
      End Enum

		<ServiceModel.OperationContract>
      Function NewSettings() As ServiceResponse(Of SyncSettingsDTO)

		<ServiceModel.OperationContract>
      Function AddSettings(settings As SyncSettingsDTO) As ServiceResponse(Of Guid?)

		''' <summary>
		''' Unlike the sync calls, DeleteSettings returns a plain ServiceResponse rather than a
		''' task.
		''' </summary>
		<ServiceModel.OperationContract>
      Function DeleteSettings(req As DeleteSettingsRequest) As ServiceResponse

		<ServiceModel.OperationContract>
      Function LoadSettings(id As Guid) As ServiceResponse(Of SyncSettingsDTO)

		<ServiceModel.OperationContract>
      Function SaveSettings(settings As SyncSettingsDTO) As ServiceResponse

		<ServiceModel.OperationContract>
      Function SyncGroup(id As Integer) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function SyncGroups() As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function SyncUser(id As Integer) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function SyncUsers() As ServiceResponse(Of TaskDTO)

   End Interface

End Namespace
