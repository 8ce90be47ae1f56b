' Manages selection lists and their items. Index supplies the "SelectionLists" view state ID,
' DeleteList and MoveItems pass their requests to the list and item services, and ListItems
' returns a list's items as JSON rows. DeleteItem uses a two-step confirmation: a first call that
' hits items in use gets back the confirmation value and affected names, and the client repeats
' the call with that value. All other service errors go to RuleViolationManager.Throw, and a
' successful write answers with a bare 200.
Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services.Extensions

Public Class SelectionListController
    Inherits ManageAreaController

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _selectionListService As ISelectionListService
    Private _selectionListItemService As ISelectionListItemService

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        _selectionListService = New SelectionListServiceClient
        _selectionListItemService = New SelectionListItemServiceClient
    End Sub

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    <HttpGet()> _
    Public Function Index(ByVal id As String) As ActionResult
        ' The id argument is ignored, so every call returns the same view state ID.
        Return JsonNetResult.GetResult(New With {Key .viewStateId = QueryUtility.GetViewStateId("SelectionLists")})
    End Function

    <HttpDelete()> _
    Public Function DeleteList(ByVal id As Integer) As ActionResult
        Dim result As ActionResult = Nothing
        Dim response = _selectionListService.DeleteList(id)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.OK)
        End If

        Return result
    End Function

    <HttpDelete()>
    Public Function DeleteItem(ByVal ids As List(Of Integer), ByVal confirmation As Integer?) As ActionResult
        Dim result As ActionResult = Nothing
        ' confirmation is Nothing on a first call and carries the value from an earlier ItemInUse
        ' reply on the retry.
        Dim request As New DeleteItemsRequest With {.Confirmation = confirmation}
        Dim response As ServiceResponse = Nothing

        ' The IDs are copied into the request's own ItemIDs collection.
        ids.ForEach(Sub(id) request.ItemIDs.Add(id))
        response = _selectionListItemService.DeleteListItems(request)

        If response.HasError Then
            ' Item deletion uses ItemInUse for the confirmation reply, not the ColumnHasData or
            ' ExtensionHasData of DataModelController.
            If response.Error.Code = ISelectionListItemService.Error.ItemInUse Then
                result = New JsonNetResult() With {.Data = New With {Key .confirmation = CType(response.Error.Tags("confirmation"), Object), Key .names = CType(response.Error.Tags("names"), Object), Key .requiresConfirmation = True}}
            Else
                RuleViolationManager.Throw(response.Error)
            End If
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.OK)
        End If

        Return result
    End Function

    Public Function ListItems(ByVal listId As Integer?) As ActionResult
        Dim response As ServiceResponse(Of SelectionListItemCollection) = Nothing
        Dim list As New List(Of Object)

        ' Without a listId no service call is made, and the reply holds an empty data array.
        If listId.HasValue Then
            response = _selectionListItemService.GetListItems(listId.Value)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            Else
                For Each item In response.Data
                    ' Label goes out under the key name, and the InUse and IsDisabled flags pass
                    ' through unchanged for the client.
                    list.Add(New With {
                             Key .id = item.ID,
                             Key .name = item.Label,
                             Key .value = item.Value,
                             Key .icon = item.Icon,
                             Key .customID = item.CustomID,
                             Key .inUse = item.InUse,
                             Key .isDisabled = item.IsDisabled
                             })
                Next

            End If
        End If

        ' The rows are wrapped in a data property. AllowGet is needed because MVC's Json refuses
        ' GET requests by default, and this action has no verb attribute, so it answers any verb.
        Return Json(New With {.data = list}, JsonRequestBehavior.AllowGet)
    End Function

    Public Function MoveItems(ByVal listId As Integer, ByVal targetId As Integer, ByVal itemIds As List(Of Integer)) As ActionResult
        Dim result As ActionResult = Nothing
        ' listId, targetId and the item IDs reach MoveListItems in a single request.
        Dim request As New MoveItemsRequest With {.ListID = listId, .TargetID = targetId, .ItemIDs = New Sydatra.Services.Collections.IntegerCollection(itemIds)}
        Dim response = _selectionListItemService.MoveListItems(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.OK)
        End If

        Return result
    End Function

End Class
