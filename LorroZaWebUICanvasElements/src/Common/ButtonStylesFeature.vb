' Exposes every style value of an IButtonStyles target as a flat editable property. Each property
' maps onto the base Styles or one of its Active, Focus, Hover and Inactive groups. Load and Save
' copy the same twenty-one values in opposite directions, so a property added here needs a line in
' both. Each colour editor names a theme default id.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Common
    <ResourceAssignment(GetType(CanvasRx), "ButtonStyles")>
    Public Class ButtonStylesFeature(Of TType As IButtonStyles)
        Inherits Feature(Of TType)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <ColorEditor(DefaultId:="veldemex-theme-button-back-color")>
        Public Property BackColor As String
        <ColorEditor(DefaultId:="veldemex-theme-button-back-color-gradient")>
        Public Property BackColorGradient As String

        ''' <summary>
        ''' Uses the back-colour theme id as its default, so an unset border matches the background.
        ''' </summary>
        <ColorEditor(DefaultId:="veldemex-theme-button-back-color")>
        Public Property BorderColor As String
        ''' <summary>
        ''' BorderRadius exists only on the base Styles; no state group has its own radius.
        ''' </summary>
        <HtmlUnitsAttribute()>
        <StringEditor()>
        Public Property BorderRadius As String
        <ColorEditor(DefaultId:="veldemex-theme-button-text-color")>
        Public Property TextColor As String

        <ColorEditor(DefaultId:="veldemex-theme-hover-border-color")>
        Public Property HoverBorderColor As String
        <ColorEditor(DefaultId:="veldemex-theme-hover-back-color")>
        Public Property HoverBackColor As String
        ''' <summary>
        ''' The Hover, Focus and Active gradients all default to the base button gradient id. Only
        ''' the Inactive gradient has an id of its own.
        ''' </summary>
        <ColorEditor(DefaultId:="veldemex-theme-button-back-color-gradient")>
        Public Property HoverBackColorGradient As String
        <ColorEditor(DefaultId:="veldemex-theme-hover-text-color")>
        Public Property HoverTextColor As String

        <ColorEditor(DefaultId:="veldemex-theme-focus-border-color")>
        Public Property FocusBorderColor As String
        <ColorEditor(DefaultId:="veldemex-theme-focus-back-color")>
        Public Property FocusBackColor As String
        <ColorEditor(DefaultId:="veldemex-theme-button-back-color-gradient")>
        Public Property FocusBackColorGradient As String
        <ColorEditor(DefaultId:="veldemex-theme-focus-text-color")>
        Public Property FocusTextColor As String


        <ColorEditor(DefaultId:="veldemex-theme-active-border-color")>
        Public Property ActiveBorderColor As String
        <ColorEditor(DefaultId:="veldemex-theme-active-back-color")>
        Public Property ActiveBackColor As String
        <ColorEditor(DefaultId:="veldemex-theme-button-back-color-gradient")>
        Public Property ActiveBackColorGradient As String
        <ColorEditor(DefaultId:="veldemex-theme-active-text-color")>
        Public Property ActiveTextColor As String


        ''' <summary>
        ''' Inactive colours all default to "button-inactive" ids, unlike the other state groups.
        ''' </summary>
        <ColorEditor(DefaultId:="veldemex-theme-button-inactive-border-color")>
        Public Property InactiveBorderColor As String
        <ColorEditor(DefaultId:="veldemex-theme-button-inactive-back-color")>
        Public Property InactiveBackColor As String
        <ColorEditor(DefaultId:="veldemex-theme-button-inactive-back-color-gradient")>
        Public Property InactiveBackColorGradient As String
        <ColorEditor(DefaultId:="veldemex-theme-button-inactive-text-color")>
        Public Property InactiveTextColor As String

        ''' <summary>
        ''' The base Styles group is read first, then Active, Focus, Hover and Inactive. Each group
        ''' supplies back colour, gradient, border colour and text colour.
        ''' </summary>
        Public Overrides Sub Load()
            With Target.Styles
                BackColor = .BackColor
                BackColorGradient = .BackColorGradient
                BorderColor = .BorderColor
                BorderRadius = .BorderRadius
                TextColor = .TextColor
            End With
            With Target.Styles.Active
                ActiveBackColor = .BackColor
                ActiveBackColorGradient = .BackColorGradient
                ActiveBorderColor = .BorderColor
                ActiveTextColor = .TextColor
            End With
            With Target.Styles.Focus
                FocusBackColor = .BackColor
                FocusBackColorGradient = .BackColorGradient
                FocusBorderColor = .BorderColor
                FocusTextColor = .TextColor
            End With
            With Target.Styles.Hover
                HoverBackColor = .BackColor
                HoverBackColorGradient = .BackColorGradient
                HoverBorderColor = .BorderColor
                HoverTextColor = .TextColor
            End With
            With Target.Styles.Inactive
                InactiveBackColor = .BackColor
                InactiveBackColorGradient = .BackColorGradient
                InactiveBorderColor = .BorderColor
                InactiveTextColor = .TextColor
            End With
        End Sub

        ''' <summary>
        ''' Writes into the existing Styles objects instead of replacing them. Any group that is
        ''' Nothing would fail here.
        ''' </summary>
        Public Overrides Sub Save()
            With Target.Styles
                .BackColor = BackColor
                .BackColorGradient = BackColorGradient
                .BorderColor = BorderColor
                .BorderRadius = BorderRadius
                .TextColor = TextColor
            End With
            With Target.Styles.Active
                .BackColor = ActiveBackColor
                .BackColorGradient = ActiveBackColorGradient
                .BorderColor = ActiveBorderColor
                .TextColor = ActiveTextColor
            End With
            With Target.Styles.Focus
                .BackColor = FocusBackColor
                .BackColorGradient = FocusBackColorGradient
                .BorderColor = FocusBorderColor
                .TextColor = FocusTextColor
            End With
            With Target.Styles.Hover
                .BackColor = HoverBackColor
                .BackColorGradient = HoverBackColorGradient
                .BorderColor = HoverBorderColor
                .TextColor = HoverTextColor
            End With
            With Target.Styles.Inactive
                .BackColor = InactiveBackColor
                .BackColorGradient = InactiveBackColorGradient
                .BorderColor = InactiveBorderColor
                .TextColor = InactiveTextColor
            End With
        End Sub
    End Class

End Namespace
