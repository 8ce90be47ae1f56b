' Prepares a designable list for one entity and folder. On construction it builds one view state
' key from the form's view and the target entity and folder, stores the key's id, and builds a
' basic view menu from the same key. GetClientInitData sends that id to the client with the
' extension, document and folder ids, the edit and delete flags, and a filter that limits rows to
' the target entity.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Models.Views
Imports LorroZa.Web

Namespace Explorer
Public Class DesignableListContent
    Inherits ExplorerContent(Of ListDataForm)

#Region "Properties"
    Private _viewStateIdProvider As ViewStateId
    Public ReadOnly Property ViewStateIdProvider() As ViewStateId
        Get
            ' The key is built on first read and then cached, so the id and the menu in Populate
            ' both come from one object. For example, view 3, entity 12 and folder 7 give a single
            ' key that every later read returns.
            _viewStateIdProvider = If(_viewStateIdProvider, New ViewStateId(Form.View.Id, TargetEntity.Id, TargetFolder.Id))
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
            {"extensionId", Form.Extension.Id},
            {"documentId", Form.Document.Id},
            {"folderId", TargetFolder.Id},
            {"viewStateId", Me.ViewStateId},
            {"allowEdit", Me.AllowEdit},
            {"allowDeleteListItem", Me.AllowDeleteListItem}
        }
        Return data
    End Function

    Private Sub Populate()
        Me.ViewStateId = Me.ViewStateIdProvider.GetId()

        Me.Menu = New ViewMenu(Me.ViewStateIdProvider.GetViewState(), ViewMenu.Configurations.Basic)
    End Sub

    Private Function GetContextualFilters() As List(Of ContextFilterModel)
        Dim filters As New List(Of ContextFilterModel)

        '  Always applying to list for entity only
        Dim entityFilter = New ContextFilterModel
        entityFilter.ID = "EntityOnly"
        entityFilter.Params.Add("entityId", TargetEntity.Id)
        filters.Add(entityFilter)

        Return filters
    End Function
End Class
End Namespace
