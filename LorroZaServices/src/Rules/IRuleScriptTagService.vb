' Handles rule-script tags. Tag records keyed by Guid are added, loaded, saved, listed and
' deleted, and tags are attached to or removed from one script. Attach and remove pass tags as a
' StringCollection rather than as tag Guids. UpdateScriptTags and DeleteTags return a TaskDTO.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

Namespace Rules

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IRuleScriptTagService

      ''' <summary>
      ''' Values are explicit from 1 to 6, so no member has the default 0. InvalidName here is 1,
      ''' while IResourceFolderService.Error.InvalidName is 0.
      ''' </summary>
      Enum [Error]
         InvalidName = 1
         InvalidDescription = 2
         InvalidColor = 3
         InvalidExpression = 4
         TagNotFound = 5
         ScriptNotFound = 6
      End Enum

      <ServiceModel.OperationContract>
      Function AddTag(tag As RuleScriptTagDTO) As ServiceResponse(Of Guid?)

      <ServiceModel.OperationContract>
      Function DeleteTags(tagIDs As GuidCollection) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function LoadTag(tagID As Guid) As ServiceResponse(Of RuleScriptTagDTO)

      <ServiceModel.OperationContract>
      Function SaveTag(tag As RuleScriptTagDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function GetTags() As ServiceResponse(Of RuleScriptTagListDTO)

      <ServiceModel.OperationContract>
      Function GetScriptTags(scriptIDs As GuidCollection) As ServiceResponse(Of RuleScriptTagListDTO)

      <ServiceModel.OperationContract>
      Function AddScriptTags(scriptID As Guid, tags As StringCollection) As ServiceResponse

      <ServiceModel.OperationContract>
      Function RemoveScriptTags(scriptID As Guid, tags As StringCollection) As ServiceResponse

      <ServiceModel.OperationContract>
      Function UpdateScriptTags(req As UpdateScriptTagsRequest) As ServiceResponse(Of TaskDTO)

      ''' <summary>
      ''' Takes only the expression text and returns a plain ServiceResponse with no typed value.
      ''' </summary>
      <ServiceModel.OperationContract>
      Function ValidateExpression(text As String) As ServiceResponse

   End Interface

End Namespace
