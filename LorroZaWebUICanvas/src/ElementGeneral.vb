' An editor feature for an element's position, size and anchors. Load copies X, Y, Height, Width
' and the two anchors from the target Element into editable properties, and Save writes the same
' six values back. RegisterDynamics first lets the base class register its properties, then
' registers these six as client-side dynamic properties.
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers.ResourceStoreTypes
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Linq.Expressions
Imports EditorModifiers = LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.Canvas.Dynamics
Imports LorroZa.Web.UI

<ResourceAssignment(GetType(CanvasRx), "Element")>
Public Class ElementGeneral
    Inherits ComponentFeatureBase(Of Element)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ''' <summary>
    ''' Filled from Target.ComponentID in Load but never written in Save, so edits to it do not
    ''' reach the element.
    ''' </summary>
    Public Property ID As String

    <EditorModifiers.Order(1)>
    <Editors.IntegerEditor()>
    Public Property AnchorBottom As Integer?
    <EditorModifiers.Order(2)>
    <Editors.IntegerEditor()>
    Public Property AnchorRight As Integer?
    <EditorModifiers.Order(1)>
    <Editors.IntegerEditor()>
    Public Property X As Integer
    <EditorModifiers.Order(2)>
    <Editors.IntegerEditor()>
    Public Property Y As Integer
    <EditorModifiers.Order(3)>
    <Editors.IntegerEditor()>
    Public Property Height As Integer
    <EditorModifiers.Order(4)>
    <Editors.IntegerEditor()>
    Public Property Width As Integer

    Public Overrides Sub Load()
        Me.ID = Target.ComponentID
        Me.X = Target.X
        Me.Y = Target.Y
        Me.Height = Target.Height
        Me.Width = Target.Width
        Me.AnchorBottom = Target.AnchorBottom
        Me.AnchorRight = Target.AnchorRight
    End Sub

    Public Overrides Sub Save()
        Target.X = Me.X
        Target.Y = Me.Y
        Target.Height = Me.Height
        Target.Width = Me.Width
        Target.AnchorBottom = Me.AnchorBottom
        Target.AnchorRight = Me.AnchorRight
    End Sub

    ''' <summary>
    ''' The base registration runs first. Each type argument matches its property's type, so the
    ''' anchors are registered as Integer? and keep their nullability.
    ''' </summary>
    Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Element))
        MyBase.RegisterDynamics(e)
        e.RegisterClient(Of Integer)(Function(o) o.X)
        e.RegisterClient(Of Integer)(Function(o) o.Y)
        e.RegisterClient(Of Integer)(Function(o) o.Height)
        e.RegisterClient(Of Integer)(Function(o) o.Width)
        e.RegisterClient(Of Integer?)(Function(o) o.AnchorBottom)
        e.RegisterClient(Of Integer?)(Function(o) o.AnchorRight)
    End Sub

End Class
