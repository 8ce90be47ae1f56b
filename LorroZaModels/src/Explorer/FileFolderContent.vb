' Prepares a file folder listing for one entity and folder. The constructor stores the id of a
' view state key built from the target entity and folder ids plus a view id, taken from either the
' form's built-in view or its own view. GetClientInitData sends that id with two fixed filters,
' the entity's type id, whether it has a process, and the upload, add, replace, edit and delete
' flags.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Queries
Imports LorroZa.Models.Views

Namespace Explorer
Public Class FileFolderContent
    Inherits ExplorerContent(Of FileFolderForm)
#Region "Properties"
    Private _viewStateIdProvider As ViewStateId
    Public ReadOnly Property ViewStateIdProvider() As ViewStateId
        Get
            ' The key is built lazily on the first read and reused for every later read.
            _viewStateIdProvider = If(_viewStateIdProvider, GetBuiltInOrCustomViewStateId())
            Return _viewStateIdProvider
        End Get
    End Property

    Public Property ViewStateId() As String
#End Region

    Public Sub New(ByVal entity As EntityBase, ByVal folder As ExplorerFolder)
        MyBase.New(entity, folder)

        Populate()
    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Dim data As New Dictionary(Of String, Object) From {
            {"contextualFilters", Me.GetContextualFilters()},
            {"entityId", TargetEntity.Id},
            {"entityTypeId", TargetEntity.Type.Id},
            {"folderId", TargetFolder.Id},
            {"viewStateId", Me.ViewStateId},
            {"hasProcess", TargetEntity.Process IsNot Nothing},
            {"folderName", TargetFolder.Name},
            {"allowUploads", Form.AllowUploads},
            {"allowAddFiles", AllowAddFiles},
            {"allowReplaceFiles", AllowReplaceFiles},
            {"allowEdit", AllowEdit},
            {"allowDeleteFile", AllowDeleteFile}
        }

        Return data
    End Function

    Private Sub Populate()
        Me.ViewStateId = Me.ViewStateIdProvider.GetId()
    End Sub

    Private Function GetContextualFilters() As List(Of ContextFilterModel)
        ' No explorer mode is consulted here, so every call returns the same two filters. For
        ' example, entity 12 and folder 7 give EntityOnly with entityId 12, then FolderOnly with
        ' folderId 7.
        Dim filters As New List(Of ContextFilterModel)
        Dim entityFilter As ContextFilterModel = Nothing
        Dim folderDescendantsFilter As ContextFilterModel = Nothing

        '  Always applying to list for entity only
        entityFilter = New ContextFilterModel
        entityFilter.ID = "EntityOnly"
        entityFilter.Params.Add("entityId", TargetEntity.Id)
        filters.Add(entityFilter)

        '  Always apply to list folder only
        folderDescendantsFilter = New ContextFilterModel
        folderDescendantsFilter.ID = "FolderOnly"
        folderDescendantsFilter.Params.Add("folderId", TargetFolder.Id)
        filters.Add(folderDescendantsFilter)

        Return filters
    End Function

    Private Function GetBuiltInOrCustomViewStateId() As ViewStateId
        Dim viewId As Integer = 0

        'Use view state processor to configure built-in views for entity type
        viewId = If(Form.UseBuiltInView, Core.Queries.View.Load(Form.BuiltInViewID).Id, Form.View.Id)

        ' viewId holds either the loaded built-in view's Id or Form.View.Id, and its initial 0 is
        ' always overwritten.
        Return New ViewStateId(viewId, TargetEntity.Id, TargetFolder.Id)
    End Function
End Class
End Namespace
