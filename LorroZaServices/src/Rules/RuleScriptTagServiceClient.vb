' Exposes the rule script tag operations through a sealed client that implements the service
' interface and passes every call through the inherited Invoke helper. Two request contracts sit
' beside it. UpdateScriptTagsRequest batches tag additions and removals across many scripts in one
' message. UnPackRequest carries a raw byte payload.
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports System.Runtime.Serialization

Namespace Rules

  ''' <summary>
  ''' Each method builds a lambda that calls the identically named operation on the service instance
  ''' Invoke hands it, with the caller's arguments captured unchanged, and returns Invoke's response
  ''' as is. Nothing is validated or transformed here, so null or empty arguments reach the service
  ''' exactly as given.
  ''' </summary>
  Public NotInheritable Class RuleScriptTagServiceClient
    Inherits ServiceClient(Of IRuleScriptTagService)
    Implements IRuleScriptTagService

    ''' <summary>
    ''' The payload is a nullable Guid, so a response may carry no ID and callers should check
    ''' HasValue before using it.
    ''' </summary>
    Public Function AddTag(tag As RuleScriptTagDTO) As ServiceResponse(Of Guid?) Implements IRuleScriptTagService.AddTag
      Return Invoke(Function(service) service.AddTag(tag))
    End Function

    ''' <summary>
    ''' DeleteTags and UpdateScriptTags wrap a TaskDTO in their response, whereas the per-script
    ''' AddScriptTags and RemoveScriptTags return a plain ServiceResponse.
    ''' </summary>
    Public Function DeleteTags(tagIDs As GuidCollection) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IRuleScriptTagService.DeleteTags
      Return Invoke(Function(service) service.DeleteTags(tagIDs))
    End Function

    Public Function LoadTag(tagID As Guid) As ServiceResponse(Of RuleScriptTagDTO) Implements IRuleScriptTagService.LoadTag
      Return Invoke(Function(service) service.LoadTag(tagID))
    End Function

    Public Function SaveTag(tag As RuleScriptTagDTO) As ServiceResponse Implements IRuleScriptTagService.SaveTag
      Return Invoke(Function(service) service.SaveTag(tag))
    End Function

    Public Function GetTags() As ServiceResponse(Of RuleScriptTagListDTO) Implements IRuleScriptTagService.GetTags
      Return Invoke(Function(service) service.GetTags())
    End Function

    Public Function GetScriptTags(scriptIDs As GuidCollection) As ServiceResponse(Of RuleScriptTagListDTO) Implements IRuleScriptTagService.GetScriptTags
      Return Invoke(Function(service) service.GetScriptTags(scriptIDs))
    End Function

    Public Function AddScriptTags(scriptID As Guid, tags As StringCollection) As ServiceResponse Implements IRuleScriptTagService.AddScriptTags
      Return Invoke(Function(service) service.AddScriptTags(scriptID, tags))
    End Function

    Public Function RemoveScriptTags(scriptID As Guid, tags As StringCollection) As ServiceResponse Implements IRuleScriptTagService.RemoveScriptTags
      Return Invoke(Function(service) service.RemoveScriptTags(scriptID, tags))
    End Function

    Public Function UpdateScriptTags(req As UpdateScriptTagsRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IRuleScriptTagService.UpdateScriptTags
      Return Invoke(Function(service) service.UpdateScriptTags(req))
    End Function

    Public Function ValidateExpression(text As String) As ServiceResponse Implements IRuleScriptTagService.ValidateExpression
      Return Invoke(Function(service) service.ValidateExpression(text))
    End Function

  End Class

  ''' <summary>
  ''' Initializers give each new request empty, non-null collections, so callers can Add to
  ''' ScriptIDs, TagsAdded or TagsRemoved at once. An update that only adds tags simply leaves
  ''' TagsRemoved empty.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class UpdateScriptTagsRequest

    <DataMember()>
    Public Property [ScriptIDs]() As GuidCollection = New GuidCollection()

    <DataMember()>
    Public Property [TagsAdded]() As StringCollection = New StringCollection()

    <DataMember()>
    Public Property [TagsRemoved]() As StringCollection = New StringCollection()

  End Class

  <HasNotLogged()>
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class UnPackRequest

    ''' <summary>
    ''' Content has no initializer, so it stays Nothing until a caller assigns the bytes.
    ''' </summary>
    <NotLogged()>
    <DataMember()>
    Public Property [Content]() As Byte()

  End Class

End Namespace
