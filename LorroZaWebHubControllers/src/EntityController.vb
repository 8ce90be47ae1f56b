Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Services
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Security
Imports LorroZa.Web.Shared.Modules.Security

Public Class EntityController
    Inherits HubAreaController

    ''' <summary>
    ''' The service client is created with each controller instance, and every action here calls
    ''' through this one field.
    ''' </summary>
    Private ReadOnly _entityService As IEntityService = New EntityServiceClient

    <HttpGet>
    Function GetSecurity(entityTypeid As Integer, Optional entityId As Integer? = Nothing, Optional parentId As Integer? = Nothing) As ActionResult
        Dim request = New GetSecurityRequest With _
        {
            .EntityID = entityId,
            .EntityTypeID = entityTypeid,
            .ParentID = parentId
        }

        Dim responseData = _entityService.GetSecurity(request)
        Dim result = responseData.Data

        ' Data is read before the error check, but it is only mapped and returned once
        ' RuleViolationManager.Throw has had the chance to raise the service error.
        If responseData.HasError Then
            RuleViolationManager.Throw(responseData.Error)
        End If

        Return JsonNetResult.GetResult(Mapper.Map(Of SecurityUIO)(result))
    End Function

    <HttpPost> _
    Function SetSecurity(id As Integer, acl As AclUIO) As ActionResult
        Dim req As New SetSecurityRequest With _
        {
            .EntityID = id,
            .ACL = Mapper.Map(Of ACL_DTO)(acl)
        }
        Dim res = _entityService.SetSecurity(req)
        If res.HasError Then
            RuleViolationManager.Throw(res.Error)
        End If

        Return New HttpStatusCodeResult(Net.HttpStatusCode.OK)
    End Function


End Class
