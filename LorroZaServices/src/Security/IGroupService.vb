' Handles groups with Integer IDs: AddGroup returns one as Integer?, LoadGroup and SaveGroup work
' on one group, and DeleteGroups takes a request and returns a TaskDTO.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Security

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IGroupService

      ''' <summary>
      ''' Implicit values run from 0 (DescriptionTooLong) to 7 (OperationNotAllowed).
      ''' </summary>
      Enum [Error]
         DescriptionTooLong
         GroupInUse
         GroupNotFound
         IsBuiltIn
         NameNotUnique
         NameRequired
         NameTooLong
         OperationNotAllowed
      End Enum

      <ServiceModel.OperationContract>
      Function AddGroup(grp As GroupDTO) As ServiceResponse(Of Integer?)

      <ServiceModel.OperationContract>
      Function LoadGroup(id As Integer) As ServiceResponse(Of GroupDTO)

      <ServiceModel.OperationContract>
      Function SaveGroup(grp As GroupDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function DeleteGroups(req As DeleteGroupsRequest) As ServiceResponse(Of TaskDTO)

   End Interface

End Namespace
