' Covers operations on groups of resources by Guid: delete, move, pack and unpack each return a
' TaskDTO, while GetPaths maps a GuidCollection to a StringCollection.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

Namespace Resources

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IResourceService

      ''' <summary>
      ''' FolderNotFound, the only member, is 0 and is also the enum's default value.
      ''' </summary>
      Enum [Error]
         FolderNotFound
      End Enum

      <ServiceModel.OperationContract>
      Function DeleteResources(req As DeleteRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function GetPaths(resourceIDs As GuidCollection) As ServiceResponse(Of StringCollection)

      <ServiceModel.OperationContract>
      Function MoveResources(req As MoveRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function PackResources(req As PackRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function UnPackResources(req As UnPackRequest) As ServiceResponse(Of TaskDTO)

   End Interface

End Namespace
