' Declares WCF operations that read permissions and security, set security, and cascade security,
' reparent, set status or update tags. The last four answer with a TaskDTO, while SetSecurity
' returns a bare ServiceResponse. The permission types are written with Global. so name lookup
' starts at the root namespace instead of inside this one.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace Entities

  ''' <summary>
  ''' Defines the entity service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IEntityService

    <OperationContract()>
    Function GetPermissions(req As GetPermissionsRequest) As ServiceResponse(Of Global.LorroZa.Services.Security.EffectivePermissions)

    <OperationContract()>
    Function ListPermissions() As ServiceResponse(Of Global.LorroZa.Services.Security.PermissionCollection)

    <OperationContract()>
    Function GetSecurity(req As GetSecurityRequest) As ServiceResponse(Of SecurityDTO)

    <OperationContract()>
    Function SetSecurity(req As SetSecurityRequest) As ServiceResponse

    <OperationContract()>
    Function CascadeSecurity(req As CascadeRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    <OperationContract()>
    Function Reparent(req As ReparentRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    <OperationContract()>
    Function SetStatus(req As SetStatusRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    <OperationContract()>
    Function UpdateTags(req As UpdateTagsRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    ''' <summary>
    ''' Specifies entity service errors.
    ''' </summary>
    Enum [Error]
      ''' <summary>
      ''' Codes start at 0, so an Error value left at its default reads as EntityNotFound.
      ''' </summary>
      EntityNotFound = 0
      EntityTypeNotFound = 1
      IdentityNotFound = 2
      ParentNotFound = 3
      SourceRequired = 4
    End Enum

  End Interface

End Namespace
