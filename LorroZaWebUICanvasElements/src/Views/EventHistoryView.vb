' Defines a canvas view of event history, the case-insensitive context filter types it carries,
' the feature that edits its scope and entity, and its toolbox entry. The feature's Load and Save
' copy only Scope and EntityId. IsGlobalScope drives whether the entity field is shown, and
' RegisterDynamics also registers EntityID on the server side.
Imports LorroZa.Services.Canvas.Elements
Imports LorroZa.Services.Canvas.Views
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.Canvas.Elements.Editors
Namespace Views

    Public Class EventHistoryView 
        Inherits Element

        ''' <summary>
        ''' The view starts at 300 by 150, and its minimums stop it from being resized below 150 in
        ''' either direction.
        ''' </summary>
        Public Sub New
            Me.ComponentName = "Event History View"
            Me.ComponentScript = "PDJS.Canvas.Core.Views.EventHistoryView"
            Me.Height = 150
            Me.Width = 300
            MinHeight = 150
            MinWidth = 150
        End Sub

        ''' <summary>
        ''' Nullable, so a view can exist with no entity chosen.
        ''' </summary>
        Public Property EntityId As Integer?
        Public Property ViewId As Integer?
        Public Property ViewStateId As String
        Public Property Scope As Integer
        Public Property ContextFilters() As ContextFilterCollectionUIO

    End Class

    Public Class ContextFilterUIO
        Public Property ID() As String
        Public Property Params() As New ContextFilterParametersUIO
    End Class

    ''' <summary>
    ''' Parameter names are matched ignoring case, so "Id" and "ID" refer to the same entry.
    ''' </summary>
    Public NotInheritable Class ContextFilterParametersUIO
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' Copying a source dictionary whose keys differ only by case throws an ArgumentException,
        ''' because the ignore-case comparer treats those keys as duplicates.
        ''' </summary>
        Public Sub New(that As IDictionary(Of String, Object))
            MyBase.New(that, StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

    Public NotInheritable Class ContextFilterCollectionUIO
        Inherits List(Of ContextFilterUIO)

    End Class

    <ResourceResolvers.ResourceAssignment(GetType(CanvasRx), "EventHistory")> _
    Public Class EventHistoryViewGeneralFeature
        Inherits ComponentFeatureBase(Of EventHistoryView, EventHistoryViewDTO)
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <Order(1)>
        <OnChangePostback(False)>
        <ScopeEditor>
        Public Property Scope As Integer

        ''' <summary>
        ''' The Ignore attribute names IsGlobalScope by string, so renaming that function breaks the
        ''' link without a compile error.
        ''' </summary>
        <Order(2)>
        <Ignore("IsGlobalScope", True)>
        <IntegerEditor>
        Public Property EntityId As Integer?

        Public Overrides Sub Load()
            Me.EntityId = Me.Target.EntityId
            Me.Scope = Me.Target.Scope
        End Sub

        Public Overrides Sub Save()
            Me.Target.EntityId = Me.EntityId
            Me.Target.Scope = Me.Scope
        End Sub

        ''' <summary>
        ''' A scope of 0 counts as global, and the entity editor is then ignored.
        ''' </summary>
        Public Function IsGlobalScope() As Boolean
            Return Me.Scope = 0
        End Function


        Public Overrides Sub RegisterDynamics(ByVal e As RegisterDynamicsArgs(Of EventHistoryView, EventHistoryViewDTO))
            MyBase.RegisterDynamics(e)
            ' The lambda reads EntityID from the DTO. VB's case-insensitive names let this refer
            ' to an EntityId member.
            e.RegisterServer(Of Integer?)(Function(o) o.EntityID)
        End Sub
    End Class

    ''' <summary>
    ''' The toolbox entry is offered only on Component and Workspace canvases.
    ''' </summary>
    <RestrictToCanvasTypes(Services.Canvas.CanvasType.Component, Services.Canvas.CanvasType.Workspace)>
    Public Class ToolboxEventHistoryView
        Inherits ToolBoxElementValidated(Of EventHistoryView)
        Public Sub New()
            MyBase.New("Event History", "table.png", "Views")
        End Sub
    End Class
End Namespace
