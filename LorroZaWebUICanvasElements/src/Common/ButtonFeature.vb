' Two property-panel features edit a Button by copying values from the target on Load and back on
' Save. The tooltip feature handles Tooltip alone. The general feature handles label, image,
' enabled state and click action, and registers three of these for client-side dynamics.
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Web.Mvc

Namespace Common
    <ResourceAssignment(GetType(CanvasRx), "Button")>
    Public Class ButtonTooltipFeature
        Inherits Feature(Of Button)
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' AllowHtml lets the MVC model binder accept markup in the tooltip instead of rejecting it
        ''' during request validation.
        ''' </summary>
        <AllowHtml>
        Public Property Tooltip As String

        Public Overrides Sub Load()
            Tooltip = Target.Tooltip
        End Sub

        Public Overrides Sub Save()
            Target.Tooltip = Tooltip
        End Sub
    End Class

    <ResourceAssignment(GetType(CanvasRx), "Button")>
    Public Class ButtonGeneralFeature
        Inherits ComponentFeatureBase(Of Button, ButtonDTO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <Order(1)>
        <StringEditor(AllowDataTags:=True)>
        Public Property Label As String
        <Order(2)>
        <ResourceSelectionEditor("Image", New String() {".jpeg", ".jpg", ".png", ".bmp", ".gif"})>
        Public Property Image As String
        <BooleanEditor>
        Public Property Enabled As Boolean
        <MapErrorCodes(0)>
        <ActionEditor>
        Public Property OnClick As Action

        Public Overrides Sub Load()
            Label = Target.Label
            Enabled = Target.Enabled
            OnClick = Target.OnClick
            Image = Target.Image
        End Sub

        Public Overrides Sub Save()
            Target.Label = Label
            Target.Enabled = Enabled
            Target.OnClick = OnClick
            Target.Image = Image
        End Sub

        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Button, ButtonDTO))
            ' The base registrations run first. Enabled, Image and Label are added on top; OnClick
            ' is not registered.
            MyBase.RegisterDynamics(e)
            e.RegisterClient(Function(o) o.Enabled)
            e.RegisterClient(Function(o) o.Image)
            e.RegisterClient(Function(o) o.Label)
        End Sub

    End Class
End Namespace
