Imports System.Web.Mvc
Imports LorroZa.Client
Imports LorroZa.Web.Manage.Modules.ExplorerModel
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Group
Imports LorroZa.Services.Explorer.Model

''' <summary>
''' Serves the explorer view for one entity type: its model tree, its name, the form types offered
''' in the context menu, and the creator permission list.
''' </summary>
Public Class EntityTypeController
    Inherits ManageAreaController


    ''' <summary>
    ''' One explorer-model service client is created per controller instance and shared by GetTree
    ''' and GetCreateableFormTypes.
    ''' </summary>
    Private _explorerModelService As IExplorerModelService = New ExplorerModelServiceClient

    <HttpGet()> _
    Function Index(entityTypeId As Integer) As ActionResult
        ' The tree is loaded first because the entity type name in the response is read from it
        ' rather than fetched separately.
        Dim tree = GetTree(entityTypeId)

        Return JsonNetResult.GetResult(
            New With {
                .explorerModel = tree,
                .entityTypeId = entityTypeId,
                .entityTypeName = tree.EntityTypeName,
                .contextMenuFolders = GetCreateableFormTypes()
            }
        )
    End Function

    <HttpGet()> _
    Function Load(id As Integer) As ActionResult
        Dim res = CType(New EntityTypeServiceClient(), IEntityTypeService).LoadEntityType(id)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return JsonNetResult.GetResult(
            New With {.id = res.Data.ID, .name = res.Data.Name}
        )
    End Function

    ''' <summary>
    ''' The permission list is output-cached for 60 seconds, so a change on the service side can
    ''' take up to a minute to reach the client.
    ''' </summary>
    <OutputCache(Duration:=60)> _
    <HttpGet()> _
    Function GetCreatorPermissions() As ActionResult
        Dim res = CType(New EntityServiceClient(), IEntityService).ListPermissions()
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return JsonNetResult.GetResult(New With {
            .permissions = res.Data
        })
    End Function

    ''' <summary>
    ''' Reduces each form type to id, icon and name for the client's context menu; an empty service
    ''' list gives an empty array, not an error.
    ''' </summary>
    Private Function GetCreateableFormTypes() As List(Of Object)
        Dim res = _explorerModelService.GetFormTypes()
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Dim list As New List(Of Object)
        For Each formType In res.Data
            list.Add(New With {
                .id = formType.ID,
                .icon = formType.Icon,
                .name = formType.Name
            })
        Next

        Return list
    End Function

    Private Function GetTree(entityTypeId As Integer) As ExplorerModelNodeUIO
        Dim res = _explorerModelService.LoadModelTree(entityTypeId)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        ' AutoMapper converts the service tree into the UI node type; a mapping for this pair must
        ' be configured, or the call fails at run time.
        Return AutoMapper.Mapper.Map(Of ExplorerModelNodeUIO)(res.Data)
    End Function

End Class
