Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Client
Imports LorroZa.Models
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Web.Resources

''' <summary>
''' Backs the entity type list screen: its view state, the list, search by term, and deletion.
''' </summary>
Public Class EntityTypesController
    Inherits ManageAreaController

    Dim _entityTypeService As IEntityTypeService = New EntityTypeServiceClient

    <HttpGet()> _
    Function Index() As ActionResult
        ' Only a view-state identifier derived from the key "EntityTypes" is returned here; the
        ' rows themselves come from List.
        Return JsonNetResult.GetResult(New With {
            .viewStateId = "EntityTypes".GetViewStateId
        })
    End Function

    <HttpDelete()> _
    Function Delete(id As Integer) As ActionResult
        Dim res = _entityTypeService.DeleteEntityType(id)
        If res.HasError Then RuleViolationManager.Throw(res.Error)
        ' Success is a bare 200 with no body; service errors are handed to RuleViolationManager
        ' before this point.
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpGet()> _
    Function List() As ActionResult
        Dim res = _entityTypeService.ListExplorable()
        ' Only explorable entity types are listed, each flattened to id, custom id, description,
        ' icon and name for the client.
        Dim items As New List(Of Object)
        If res.HasError Then RuleViolationManager.Throw(res.Error)
        For Each entityType In res.Data
            items.Add(New With {
                .id = entityType.ID,
                .customId = entityType.CustomID,
                .description = entityType.Description,
                .icon = entityType.Icon,
                .name = entityType.Name
            })
        Next
        Return JsonNetResult.GetResult(items)
    End Function

    <HttpGet()> _
    Function Query(term As String) As ActionResult
        Dim res = _entityTypeService.Query(term)
        If res.HasError Then RuleViolationManager.Throw(res.Error)
        ' The search term goes to the service unchanged, and its result is serialized as the
        ' service returns it.
        Return JsonNetResult.GetResult(res.Data)
    End Function

End Class
