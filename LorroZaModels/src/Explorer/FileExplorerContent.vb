' Prepares a file explorer for one entity and folder. Its view state key combines a view id with
' the target entity and folder ids. The view id comes from either the form's built-in view, loaded
' by id, or the form's own view. The constructor stores the key's id and builds a basic view menu
' from the key's view state. GetClientInitData then sends that id, the folder id and name, and
' filters chosen by the form's explorer mode.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Queries
Imports LorroZa.Models.Views

Namespace Explorer
Public Class FileExplorerContent
    Inherits ExplorerContent(Of FileExplorerForm)
#Region "Properties"
    Private _viewStateIdProvider As ViewStateId
    Public ReadOnly Property ViewStateIdProvider() As ViewStateId
        Get
            ' The key is created on first access and cached, so the id and the menu set in
            ' Populate come from the same key object.
            _viewStateIdProvider = If(_viewStateIdProvider, GetBuiltInOrCustomViewStateId())
            Return _viewStateIdProvider
        End Get
    End Property

    Public Property ViewStateId() As String

    Public Property Menu() As ViewMenu

#End Region

    Public Sub New(ByVal entity As EntityBase, ByVal folder As ExplorerFolder)
        MyBase.New(entity, folder)

        Populate()
    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Dim data As New Dictionary(Of String, Object) From {
            {"contextualFilters", Me.GetContextualFilters()},
            {"entityId", TargetEntity.Id},
            {"folderId", TargetFolder.Id},
            {"viewStateId", Me.ViewStateId},
            {"folderName", TargetFolder.Name}
          }
        Return data
    End Function

    Private Sub Populate()
        Me.ViewStateId = Me.ViewStateIdProvider.GetId()

        Me.Menu = New ViewMenu(Me.ViewStateIdProvider.GetViewState(), ViewMenu.Configurations.Basic)
    End Sub

    Private Function GetContextualFilters() As List(Of ContextFilterModel)
        Dim filters As New List(Of ContextFilterModel)

        Dim entityDescendantsFilter As ContextFilterModel = Nothing
        Dim entityFilter As ContextFilterModel = Nothing
        Dim folderDescendantsFilter As ContextFilterModel = Nothing

        ' Each mode adds its own filters, and a mode not listed here yields an empty list. For
        ' example, EntityAndFolder with entity 12 and folder 7 gives EntityOnly with entityId 12,
        ' then FolderAndDescendants with folderId 7.
        Select Case Form.ExplorerMode
            Case FileExplorerMode.EntityAndDescendants
                '  Always apply to list by entity and all its descendants
                entityDescendantsFilter = New ContextFilterModel
                entityDescendantsFilter.ID = "EntityAndDescendants"
                entityDescendantsFilter.Params.Add("entityId", TargetEntity.Id)
                filters.Add(entityDescendantsFilter)
            Case FileExplorerMode.EntityOnly
                '  Always apply to list entity only
                entityFilter = New ContextFilterModel
                entityFilter.ID = "EntityOnly"
                entityFilter.Params.Add("entityId", TargetEntity.Id)
                filters.Add(entityFilter)
            ' This mode sends two filters, so the client receives both the entity restriction and
            ' the folder-and-descendants restriction.
            Case FileExplorerMode.EntityAndFolder
                '  Always apply to list entity only
                entityFilter = New ContextFilterModel
                entityFilter.ID = "EntityOnly"
                entityFilter.Params.Add("entityId", TargetEntity.Id)
                filters.Add(entityFilter)
                '  Always apply to list folder and descendants
                folderDescendantsFilter = New ContextFilterModel
                folderDescendantsFilter.ID = "FolderAndDescendants"
                folderDescendantsFilter.Params.Add("folderId", TargetFolder.Id)
                filters.Add(folderDescendantsFilter)
        End Select

        Return filters
    End Function

    Private Function GetBuiltInOrCustomViewStateId() As ViewStateId
        Dim viewId As Integer = 0

        'Use view state processor to configure built-in views for entity type
        viewId = If(Form.UseBuiltInView, Core.Queries.View.Load(Form.BuiltInViewID).Id, Form.View.Id)

        ' When UseBuiltInView is set, viewId is the Id of the view loaded by BuiltInViewID rather
        ' than Form.View.Id. For example, built-in view 5 with entity 12 and folder 7 gives a key
        ' on view 5, entity 12, folder 7.
        Return New ViewStateId(viewId, TargetEntity.Id, TargetFolder.Id)
    End Function
End Class
End Namespace
