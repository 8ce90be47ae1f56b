' Edits the login page theme, meaning its background color, text color and background image. Load
' reads these from the target and Save writes them back after the base feature's own save.
Imports Sydatra.Client
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Settings
    <ResourceAssignment(GetType(Web.Resources.Features), "LoginTheme")>
    Public Class LoginThemeFeature
        Inherits UI.FeatureSets.Feature(Of LoginThemeUIO)

        Public Sub New(context As TargetContext)
            MyBase.New(context)

        End Sub

        ''' <summary>
        ''' Order sets the display position; both colors are required and accept only inline color
        ''' values, with theme colors and transparency turned off.
        ''' </summary>
        <Order(1), Required, ColorEditor(AllowInlineColors:=True, AllowThemeColors:=False, AllowTransparent:=False)>
        Public Property BackColor As String

        <Order(2), Required, ColorEditor(AllowInlineColors:=True, AllowThemeColors:=False, AllowTransparent:=False)>
        Public Property TextColor As String

        ''' <summary>
        ''' The resource picker only offers .jpeg, .jpg and .png files.
        ''' </summary>
        <Order(3), ResourceSelectionEditor("BackgroundImage", ".jpeg", ".jpg", ".png")>
        Public Property BackgroundId As Guid?

        Public Property BackgroundImage As String

        Public Overrides Sub Load()
            MyBase.Load()

            ' The feature's BackColor maps to the target's BackgroundColor, so the two names
            ' differ.
            Me.BackColor = Target.BackgroundColor
            Me.BackgroundImage = Target.BackgroundImage
            Me.TextColor = Target.TextColor
        End Sub

        Public Overrides Sub Save()
            MyBase.Save()

            Target.BackgroundColor = Me.BackColor
            Target.BackgroundImage = Me.BackgroundImage
            Target.TextColor = Me.TextColor
        End Sub

    End Class
End Namespace
