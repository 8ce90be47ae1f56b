' Builds the client start-up data for an event history view of one entity in one folder. The
' constructor fixes a view-state id and menu from the "EventHistory" view. GetClientInitData later
' sends that id with the entity, the folder and a single entity filter.
Imports LorroZa.Core.Explorer
Imports LorroZa.Models.Views
Imports LorroZa.Web

Namespace Explorer
    Public Class EventHistoryContent
        Inherits ExplorerContent(Of BasicForm)

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"contextualFilters", GetContextualFilters()},
                {"entityId", TargetEntity.Id},
                {"folderId", TargetFolder.Id},
                {"viewStateId", ViewStateId}
            }
        End Function

#Region "ViewState"
        Private _viewStateIdProvider As ViewStateId

        Public ReadOnly Property ViewStateIdProvider() As ViewStateId
            Get
                ' Created once on first access and then reused, so both calls in Populate share
                ' one provider keyed by view, entity and folder.
                _viewStateIdProvider = If(_viewStateIdProvider, New ViewStateId(Core.Queries.View.Load("EventHistory").Id, TargetEntity.Id, TargetFolder.Id))
                Return _viewStateIdProvider
            End Get
        End Property

        Public Property ViewStateId As String
        Public Property Menu As ViewMenu
#End Region

        Public Sub New(entity As Core.EntityBase, folder As Core.Explorer.ExplorerFolder)
            MyBase.New(entity, folder)

            Populate()
        End Sub

        Private Sub Populate()
            ViewStateId = ViewStateIdProvider.GetId()
            Menu = New ViewMenu(ViewStateIdProvider.GetViewState(), ViewMenu.Configurations.Basic)
        End Sub

        Private Function GetContextualFilters() As List(Of ContextFilterModel)
            Dim filters = New List(Of ContextFilterModel)

            Dim filter = New ContextFilterModel()
            filter.ID = "EntityOnly"
            ' The filter limits results to the current entity, and only this one filter is ever
            ' returned.
            filter.Params.Add("entityId", TargetEntity.Id)
            filters.Add(filter)

            Return filters
        End Function


    End Class
End Namespace
