' Security endpoints over the entity service. One computes effective permissions for an entity.
' The other cascades an entity's security as a task and returns a TaskStart for it.
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Security
Imports LorroZa.Web
Imports LorroZa.Web.Shared.Modules.Security

Public Class SecurityController
    Inherits SharedAreaController

    Dim _entityService As IEntityService = New EntityServiceClient

    <HttpPost()>
    Function GetEffectivePermissions(ByVal entityId As Integer, Optional ByVal aces As AceCollectionUIO = Nothing, Optional ByVal identityId As Integer = Nothing) As ActionResult

        Dim req As New GetPermissionsRequest With {.EntityID = entityId, .IdentityID = identityId}
        Dim res As ServiceResponse(Of EffectivePermissions)

        ' Posted aces are wrapped in an AclUIO and mapped to ACL_DTO for the request; without them
        ' no ACL is set.
        If aces IsNot Nothing Then req.ACL = Mapper.Map(Of ACL_DTO)(New AclUIO With {.Aces = aces})

        res = _entityService.GetPermissions(req)

        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return Serialization.JsonNetResult.GetResult(res.Data)
    End Function

    <HttpPost()>
    Function CascadePermissions(ByVal entityId As Integer, ByVal delete As Boolean, ByVal replace As Boolean) As ActionResult
        ' The replace flag is sent as Update.
        Dim req As New CascadeRequest With {.EntityID = entityId, .Delete = delete, .Update = replace}
        Dim res As ServiceResponse(Of TaskDTO)

        res = _entityService.CascadeSecurity(req)

        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return Serialization.JsonNetResult.GetResult(New TaskStart(res.Data.TaskID))
    End Function

End Class
