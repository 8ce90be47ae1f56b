' Exposes an ImageButton's settings as editable features. Each class keeps its own copy of the
' target's values, fills it in Load and writes it back in Save, so setting a property leaves the
' target unchanged until Save runs. One class covers the image URL, enabled state and click action
' and registers two of them with the client. The other covers only the tooltip.
Imports Sydatra.Services
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Queries
Imports LorroZa.Web.UI
Imports System.Web.Mvc

Namespace Common

    <ResourceAssignment(GetType(CanvasRx), "ImageButton")>
    Public Class ImageButtonGeneralFeature
        Inherits ComponentFeatureBase(Of ImageButton)


        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Private _ImageUrl As String
        <Order(1)>
        <MapErrorCodes(SizingApiErrorCodes.NotFound)>
        <ResourceSelectionEditor("ImageUrl", ".jpeg", ".jpg", ".png", ".bmp")>
        Public Property ImageUrl As String
            Get
                Return _ImageUrl
            End Get
            Set(value As String)
                _ImageUrl = value
            End Set
        End Property

        Private _Enabled As Boolean
        <Order(1)>
        <BooleanEditor>
        Public Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
            Set(value As Boolean)
                _Enabled = value
            End Set
        End Property

        Private _OnClick As Action

        <Order(2)>
        <MapErrorCodes(SizingApiErrorCodes.Conflict)>
        <ActionEditor>
        Public Property OnClick() As Action
            Get
                Return _OnClick
            End Get
            Set(value As Action)
                _OnClick = value
            End Set
        End Property


        ''' <summary>
        ''' Load must run before the properties are read. Otherwise Save writes the field defaults
        ''' (Nothing, False, Nothing) over the target.
        ''' </summary>
        Public Overrides Sub Load()
            ImageUrl = Target.ImageUrl
            Enabled = Target.Enabled
            ' The Action is copied by reference, so the feature and the target hold the same
            ' delegate.
            OnClick = Target.OnClick
        End Sub

        Public Overrides Sub Save()
            Target.ImageUrl = ImageUrl
            Target.Enabled = Enabled
            Target.OnClick = OnClick
        End Sub

        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of ImageButton))
            ' The base registrations run first. This override only adds to them.
            MyBase.RegisterDynamics(e)
            ' OnClick is not registered here, so only Enabled and ImageUrl are registered with the
            ' client.
            e.RegisterClient(Function(o) o.Enabled)
            e.RegisterClient(Function(o) o.ImageUrl)
        End Sub
    End Class

    <ResourceAssignment(GetType(CanvasRx), "Button")>
    Public Class ImageButtonTooltipFeature
        Inherits Feature(Of ImageButton)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub


        Private _Tooltip As String
        ''' <summary>
        ''' AllowHtml lets MVC model binding accept markup in Tooltip instead of rejecting it during
        ''' request validation.
        ''' </summary>
        <AllowHtml>
        Public Property Tooltip As String
            Get
                Return _Tooltip
            End Get
            Set
                _Tooltip = Value
            End Set
        End Property


        Public Overrides Sub Load()
            Tooltip = Target.Tooltip
        End Sub

        ''' <summary>
        ''' Save copies only Tooltip back. The other ImageButton values are left to other features.
        ''' </summary>
        Public Overrides Sub Save()
            Target.Tooltip = Tooltip
        End Sub
    End Class

End Namespace
