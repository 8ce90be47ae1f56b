' Defines a batch canvas form field and the designer feature that edits it. BatchField holds the
' element's state, with its size defaults set in its constructor. BatchFieldFeature copies part of
' that state into editor properties in Load and writes it back in Save. The Scope editor gets its
' options from the "batchScope" entry added in SetInitializationData. The Ignore attributes on
' Scope and EntityID name the two private functions at the end.
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.UI.Canvas.Elements.Views
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms
    Public Class BatchField
        Inherits FormField

        Public Sub New()
            ' The base FormField constructor runs first and sets Width 300 and MinHeight 50, so
            ' the field ends up 100 high by 300 wide with MinHeight raised to 75.
            Height = 100
            Width = 300
            MinHeight = 75
            Me.Scope = BatchFieldScope.Entity
            Me.ComponentName = "Batch Field"
            Me.ComponentScript = "PDJS.Canvas.Core.Forms.BatchField"
        End Sub

        Public Property Scope As BatchFieldScope
        Public Property EntityId As Integer?
        Public Property ContextId As String

        Public Property MaxItems As Integer?
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so IDs can be added without a null check.
        ''' </summary>
        Public Property SelectedIds As New List(Of Integer)

        <MapsToAttribute>
        Public Property DialogTitle As String
        <MapsToAttribute>
        Public Property DialogHeight As Integer?
        <MapsToAttribute>
        Public Property DialogWidth As Integer?

        <MapsToAttribute>
        Public Property ShowCheckboxes As Boolean = False

        Public Property SelectIdentities As Boolean = False

        Public Property ViewId As Integer?

        <ViewEditor()>
        Public Property ViewStateId As String

        Public Property ContextFilters As ContextFilterCollectionUIO

    End Class

    <ResourceAssignment(GetType(CanvasRx), "BatchField")>
    Public Class BatchFieldFeature
        Inherits ComponentFeatureBase(Of BatchField, BatchFieldDTO)
        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <Order(1)>
        <MapErrorCodes(ValidationError.Required)>
        <StringEditor()>
        Public Property ContextID As String

        <Order(2)>
        <IntegerEditor()>
        Public Property MaxItems As Integer?

        <Order(3)>
        <BooleanEditor()>
        Public Property ShowCheckboxes As Boolean

        <Order(1)>
        <StringEditor()>
        Public Property Title As String
        ''' <summary>
        ''' The editor attribute declares a 250 to 1000 range, and the nullable type lets the dialog
        ''' size stay unset.
        ''' </summary>
        <Order(2)>
        <IntegerEditor(MinValue:=250, MaxValue:=1000)>
        Public Property Height As Integer?
        <Order(3)>
        <IntegerEditor(MinValue:=250, MaxValue:=1000)>
        Public Property Width As Integer?

        <Order(4)>
        <OnChangePostback(False)>
        <Ignore("NotEntities", True)>
        <ListEditor("batchScope")>
        Public Property Scope As BatchFieldScope

        <Order(5)>
        <Ignore("NotEntities", True)>
        <Ignore("IsGlobalScope", True)>
        <IntegerEditor()>
        Public Property EntityID As Integer?

        ''' <summary>
        ''' Title, Height and Width here map to DialogTitle, DialogHeight and DialogWidth, not to
        ''' the element's own size. SelectedIds, ViewId, ViewStateId, ContextFilters and
        ''' SelectIdentities are neither loaded nor saved here.
        ''' </summary>
        Public Overrides Sub Load()
            ContextID = Target.ContextId

            MaxItems = Target.MaxItems

            ShowCheckboxes = Target.ShowCheckboxes

            Title = Target.DialogTitle
            Height = Target.DialogHeight
            Width = Target.DialogWidth

            Scope = Target.Scope
            EntityID = Target.EntityId
        End Sub

        Public Overrides Sub Save()
            Target.ContextId = ContextID
            Target.MaxItems = MaxItems
            Target.ShowCheckboxes = ShowCheckboxes

            Target.DialogTitle = Title
            Target.DialogHeight = Height
            Target.DialogWidth = Width

            Target.Scope = Scope
            Target.EntityId = EntityID
        End Sub

        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of BatchField, BatchFieldDTO))
            MyBase.RegisterDynamics(e)
            e.RegisterServer(Function(o) o.EntityID)
        End Sub

        ''' <summary>
        ''' Dictionary.Add throws if the base call already added "batchScope". The two items carry
        ''' the Entity and Global enum values offered by the Scope list editor.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)
            data.Add("batchScope", New List(Of ListItem) From {New ListItem("Entity", BatchFieldScope.Entity), New ListItem("Global", BatchFieldScope.Global)})
        End Sub

        ''' <summary>
        ''' Both read Target rather than the editor properties, so a Scope change shows only after
        ''' Save.
        ''' </summary>
        Private Function IsGlobalScope() As Boolean
            Return Target.Scope = BatchFieldScope.Global
        End Function
        Private Function NotEntities() As Boolean
            Return Target.SelectIdentities
        End Function

    End Class

End Namespace
