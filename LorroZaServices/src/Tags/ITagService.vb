' Handles tags keyed by Guid: they are added, loaded by ID or by name, saved, checked for
' references, and deleted through a task.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

Namespace Tags

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface ITagService

      ''' <summary>
      ''' Explicit values 1 to 4 leave 0 without a name.
      ''' </summary>
      Enum [Error]
         InvalidName = 1
         InvalidDescription = 2
         TagNotFound = 3
         TagInUse = 4
      End Enum

      <ServiceModel.OperationContract>
      Function AddTag(tag As TagDTO) As ServiceResponse(Of Guid?)

      <ServiceModel.OperationContract>
      Function DeleteTags(req As DeleteRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function LoadTag(tagID As Guid) As ServiceResponse(Of TagDTO)

      ''' <summary>
      ''' The by-name overload is exposed as LoadTagByName because WCF operation names must be
      ''' unique within a contract.
      ''' </summary>
      <ServiceModel.OperationContract(Name:="LoadTagByName")>
      Function LoadTag(name As String) As ServiceResponse(Of TagDTO)

      <ServiceModel.OperationContract>
      Function SaveTag(tag As TagDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function GetReferences(tagID As Guid) As ServiceResponse(Of TagReferencesDTO)

   End Interface

End Namespace
