Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Shared.Modules.Rules
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
    ''' <summary>
    ''' Creates, edits and deletes rows of list data in an entity's folder through the form service.
    ''' </summary>
    Public Class ListItemController
        Inherits CanvasControllerBase

        Private _formService As IFormService = New FormServiceClient()

        ''' <summary>
        ''' Create maps the posted document, adds a row under folderId and extensionId, then returns
        ''' the mapped result with the document reloaded.
        ''' </summary>
        <HttpPost()>
        Function Create(document As Document, entityId As Integer, folderId As Integer, extensionId As Integer) As ActionResult

            Dim dto = Mapper.Map(Of DocumentDTO)(document)
            Dim req As New CreateListDataRequest() With {
                .Document = dto,
                .EntityID = entityId,
                .FolderID = folderId,
                .ExtensionID = extensionId
            }

            Dim resp = _formService.CreateListData(req)
            If resp.HasError Then RuleViolationManager.Throw(resp.Error)

            Dim listDataResp = Mapper.Map(Of ListDataResponseUIO)(resp.Data)
            ' Reloaded with the posted entityId and no event or context, unlike
            ' FormController.Save which uses values from the service response.
            listDataResp.Document = GetDocument(document.ComponentID, entityId)

            Return JsonNet(listDataResp)
        End Function

        ''' <summary>
        ''' rowIds lists the rows to remove in the folder; no document is read or reloaded.
        ''' </summary>
        <HttpDelete()>
        Function Delete(entityId As Integer, folderId As Integer, rowIds As List(Of Integer)) As ActionResult
            Dim req As New DeleteListDataRequest() With {
                .EntityID = entityId,
                .FolderID = folderId,
                .RowIDs = rowIds
            }

            Dim resp = _formService.DeleteListData(req)
            If resp.HasError Then RuleViolationManager.Throw(resp.Error)

            ' The response carries only the task id from the service, wrapped in TaskStart, not a
            ' row list or document.
            Return JsonNetResult.GetResult(
                New TaskStart(resp.Data.TaskID)
            )
        End Function

        ''' <summary>
        ''' Like Create but applies the posted document to the rows in rowIds.
        ''' </summary>
        <HttpPost()>
        Function Edit(document As Document, entityId As Integer, folderId As Integer, extensionId As Integer, rowIds As List(Of Integer)) As ActionResult
            Dim dto = Mapper.Map(Of DocumentDTO)(document)
            Dim req As New EditListDataRequest() With {
                .Document = dto,
                .FolderID = folderId,
                .EntityID = entityId,
                .ExtensionID = extensionId,
                .RowIDs = rowIds
            }

            Dim resp = _formService.EditListData(req)
            If resp.HasError Then RuleViolationManager.Throw(resp.Error)

            Dim listDataResp = Mapper.Map(Of ListDataResponseUIO)(resp.Data)
            ' Same reload as Create, with the posted entityId.
            listDataResp.Document = GetDocument(document.ComponentID, entityId)

            Return JsonNet(listDataResp)
        End Function
    End Class
End Namespace
