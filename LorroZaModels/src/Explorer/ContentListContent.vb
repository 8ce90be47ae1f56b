Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Models.Views
Imports LorroZa.Web

Namespace Explorer
''' <summary>
''' List of items for the target entity and all its descendants. The browser also gets the item
''' types the user may create here.
''' </summary>
Public Class ContentListContent
    Inherits ExplorerContent(Of ContentListForm)
#Region "Properties"
    Private _viewStateIdProvider As ViewStateId
    Public ReadOnly Property ViewStateIdProvider() As ViewStateId
        Get
            ' Built once and cached, so the id in Populate and the state read in
            ' GetCreatableTypesList share one key of view, entity and folder.
            _viewStateIdProvider = If(_viewStateIdProvider, New ViewStateId(Form.View.Id, TargetEntity.Id, TargetFolder.Id))
            Return _viewStateIdProvider
        End Get
    End Property

    Public Property ViewStateId() As String

#End Region

    Public Sub New(ByVal entity As EntityBase, ByVal folder As ExplorerFolder)
        MyBase.New(entity, folder)

        ' Must follow MyBase.New, because the provider reads Form, TargetEntity and TargetFolder.
        Populate()
    End Sub

    Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
        Dim data As New Dictionary(Of String, Object) From {
            {"contextualFilters", Me.GetContextualFilters()},
            {"entityId", TargetEntity.Id},
            {"viewStateId", Me.ViewStateId},
            {"doubleClickMode", Form.DoubleClickMode},
            {"promptAfterCreate", Form.PromptAfterCreate},
            {"entityTypes", Me.GetEntityTypes()},
            {"allowCreateEntity", Me.Form.AllowCreateEntity},
            {"allowAddChildren", Me.AllowAddChildren}
        }

        Return data
    End Function

    Private Sub Populate()
        Me.ViewStateId = Me.ViewStateIdProvider.GetId()
    End Sub

    Private Function GetContextualFilters() As List(Of ContextFilterModel)
        Dim filters = New List(Of ContextFilterModel)

        '  always apply filter to list by entity and all descendants
        Dim entityDescendantsFilter = New ContextFilterModel
        ' This is the only filter sent, so the list is always scoped to this entity's descendants.
        entityDescendantsFilter.ID = "DescendantsOnly"
        entityDescendantsFilter.Params.Add("entityId", TargetEntity.Id)
        filters.Add(entityDescendantsFilter)

        Return filters
    End Function

    ''' <summary>
    ''' Returns an empty list when creation is off, when AddChildren is missing, or when the view
    ''' state leaves no allowed type.
    ''' </summary>
    Private Function GetEntityTypes() As List(Of Object)
        Dim list As List(Of EntityType) = Nothing
        Dim _entityTypes As New List(Of Object)

        'get unfiltered types list
        'we only want unique entity types, not all entity type links (ex. children by but also children by categories); only unique most specific types 
        'we can create entities of a type only if permitted

        Dim entityTypes = Me.GetCreatableTypesList()

        'only want those user has create permissions on
        list = entityTypes.Where(Function(o) o.ACL.HasPermissions(SecurityPermission.Create)).ToList()

        'select id, name, icon nad description from each type
        For Each item In list
            ' Only these four fields go to the browser, under these property names.
            _entityTypes.Add(New With {.Id = item.Id, .Name = item.Name, .Icon = item.Icon, .Description = item.Description})
        Next

        Return _entityTypes
    End Function

    ''' <summary>
    ''' Includes only the types of entities permitted to be created, according to entity links and view limitations
    ''' </summary>
    ''' <returns>Type objects (entity child types) that are permitted limit to the most-specific type of entity (not parent types) and are unique</returns>
    ''' <remarks></remarks>
    Private Function GetCreatableTypesList() As List(Of EntityType)
        'all types for each child link (children by specified link & possibly categories)
        Dim idsAllChildTypes As New List(Of Integer)

        'id of types permitted from a view standpoint
        Dim idsTypesFromView As New List(Of Integer)

        'get all link types, both by and categories by which the entity has children
        If (Form.AllowCreateEntity AndAlso TargetEntity.ACL.HasPermissions(SecurityPermission.AddChildren)) Then
            ' One child type can appear under several links, so ids can repeat here.
            For Each link As EntityTypeLink In TargetEntity.Type.Links
                idsAllChildTypes.Add(link.ChildType.Id)
            Next

            'get types in view ("what are list considered refined to")
            If (Form.View.HasEntTypeTargets) Then
                'get first entity type target, that's the children by link of the entity
                Dim state As ViewState = Form.View.GetState(Me.ViewStateIdProvider)

                'must the state too!
                If (state.HasEntTypeTargets) Then
                    ' Only the first anchor of the state bounds is read. Ids that are not child
                    ' types of a link are dropped. Example: links give {3, 5} and the anchor holds
                    ' {5, 7}, so only 5 is kept.
                    For Each id In state.Bounds.Anchor(0)
                        'because a user cannot create a child unless they can see it in the list in the first place
                        'we must restrict that with the query
                        'this filters out types of entities on which a user has addChildren permission,
                        'but which they could not accurately be doing so, given the view limitation whenever it is present
                        If (idsAllChildTypes.Contains(id)) Then
                            idsTypesFromView.Add(id)
                        End If
                    Next

                End If
            Else
                ' Without view type targets, every linked child type is allowed. This shares the
                ' list rather than copying it.
                idsTypesFromView = idsAllChildTypes
            End If

        End If

        'return entity types based on the retrieved id values
        Return idsTypesFromView.Distinct().Select(Function(id) EntityType.Load(id)).ToList()
    End Function
End Class
End Namespace
