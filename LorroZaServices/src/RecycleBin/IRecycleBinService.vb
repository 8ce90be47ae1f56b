' Declares the recycle-bin contract: delete, purge and restore each take their own request type
' and return a TaskDTO.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace RecycleBin

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IRecycleBinService

      ''' <summary>
      ''' Error is bracketed because it is a keyword; its one member, LicenseReadOnly, is 0.
      ''' </summary>
      Enum [Error]
         LicenseReadOnly
      End Enum

      <ServiceModel.OperationContract>
      Function DeleteEntities(req As DeleteRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function PurgeEntities(req As PurgeRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function RestoreEntities(req As RestoreRequest) As ServiceResponse(Of TaskDTO)

   End Interface

End Namespace
