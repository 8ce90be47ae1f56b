' Manages rule scripts keyed by Guid: they are added, loaded, saved, formatted, audited, traced
' through reference trees, packed, unpacked and executed. Execution comes in three forms.
' ExecuteRules returns a ScriptResponse directly, ExecuteRulesTask takes the same ExecuteRequest
' but returns a TaskDTO, and BatchExecuteRules takes a BatchExecuteRequest. Deleting, packing and
' unpacking also return a TaskDTO.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace Rules

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IRuleService

      ''' <summary>
      ''' CompileFailed and ExecuteFailed are 0 and 1. IsBuiltIn is set to 4 and the members after
      ''' it count on from there, so 2 and 3 are unused and WorkDirectoryNotSet is 19.
      ''' </summary>
      Enum [Error]
         CompileFailed
         ExecuteFailed
         IsBuiltIn = 4
         ScriptInUse
         ScriptNotFound
         UnpackDuplicate
         CategoryInvalid
         CategoryTooLong
         DescriptionTooLong
         NameInvalid
         NameNotUnique
         NameRequired
         NameTooLong
         InvalidExtension
         InvalidFolder
         InvalidContent
         ScriptHasChanged
         WorkDirectoryNotSet
      End Enum

		<ServiceModel.OperationContract>
      Function AddScript(script As RuleScriptDTO) As ServiceResponse(Of Guid?)

		<ServiceModel.OperationContract>
      Function DeleteScripts(req As DeleteRulesRequest) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function LoadScript(scriptID As Guid, content As Boolean) As ServiceResponse(Of RuleScriptDTO)

		''' <summary>
		''' SaveScript takes a confirmed flag as well as the script, and returns a ScriptContentDTO,
		''' the same type FormatScript returns for raw content.
		''' </summary>
		<ServiceModel.OperationContract>
      Function SaveScript(script As RuleScriptDTO, confirmed As Boolean) As ServiceResponse(Of ScriptContentDTO)

      <ServiceModel.OperationContract>
      Function FormatScript(content As String) As ServiceResponse(Of ScriptContentDTO)

      <ServiceModel.OperationContract>
      Function GetAuditContent(auditID As Long) As ServiceResponse(Of AuditContentDTO)

      ''' <summary>
      ''' maxResults is a plain Integer with no range set by the contract.
      ''' </summary>
      <ServiceModel.OperationContract>
      Function GetAuditHistory(scriptID As Guid, maxResults As Integer) As ServiceResponse(Of AuditHistoryDTO)

      <ServiceModel.OperationContract>
      Function GetReferences(scriptIDs As GuidCollection) As ServiceResponse(Of ScriptReferencesDTO)

      <ServiceModel.OperationContract>
      Function GetCanvasReferenceTree() As ServiceResponse(Of ReferenceTreeNodeCollection)

      <ServiceModel.OperationContract>
      Function GetScriptReferenceTree() As ServiceResponse(Of ReferenceTreeNodeCollection)

		<ServiceModel.OperationContract>
      Function PackScripts() As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function UnPackScripts(req As ImportRequest) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function ExecuteRules(req As ExecuteRequest) As ServiceResponse(Of ScriptResponse)

		<ServiceModel.OperationContract>
      Function ExecuteRulesTask(req As ExecuteRequest) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function BatchExecuteRules(req As BatchExecuteRequest) As ServiceResponse(Of TaskDTO)

   End Interface

End Namespace
