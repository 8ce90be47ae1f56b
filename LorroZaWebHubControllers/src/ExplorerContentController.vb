Imports System.Web.Mvc
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.ListData
Imports Sydatra.Services
Imports LorroZa.Web.Hub

''' <summary>
''' Offers two POST actions that delete explorer content. Row deletion goes through the list data
''' service client and returns its optional Guid wrapped in a TaskStart as JSON; file deletion goes
''' through a FileController and returns a tree node for the first file's parent.
''' </summary>
Public Class ExplorerContentController
    Inherits HubAreaController

    Private _listDataService As IListDataService

    Public Sub New()
        _listDataService = New ListDataServiceClient()
    End Sub

#Region " Actions "
    <HttpPost> _
    Public Function DesignableListItemDelete(entityId As Integer, folderId As Integer, items As List(Of Integer)) As ActionResult

        Dim request As New DeleteRequest With {
            .EntityId = entityId,
            .FolderId = folderId,
            .RowIds = items
        }

        Dim response As ServiceResponse(Of Guid?) = _listDataService.DeleteRows(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)

        End If

        Return JsonNetResult.GetResult(New TaskStart(response.Data))

    End Function

    <HttpPost> _
    Public Function DeleteFiles(ids As List(Of Integer)) As ActionResult

        Dim fileController As New FileController()

        ' Loaded before Delete runs so the returned node can still use the file's parent and
        ' folder; an empty list makes FirstOrDefault pass 0.
        Dim file As Core.Files.File = Core.Files.File.Load(ids.FirstOrDefault())

        fileController.Delete(ids)

        Return JsonNet(New Models.ExplorerTreeNode(file.GetParent(), file.Folder))
    End Function
#End Region
End Class
