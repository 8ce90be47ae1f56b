' Presents the theme as a flat form of five fields. Load copies colours and the login background
' image from the target's nested Ui and Login parts into properties. Save runs the base save and
' then copies them back. Attributes drive the editor: Order ranks fields within each region,
' Required marks the four colours as mandatory and ColorEditor disallows transparency. Ignore ties
' the three login fields to IsLocalAuth.
Imports LorroZa.Client.Shared.Themes
Imports LorroZa.Services.Framework
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports Sydatra.Client

Namespace Settings

    <ResourceAssignment(GetType(Web.Resources.Features), "Theme")>
    Public Class ThemeFeature
        Inherits Feature(Of ThemeUIO)

        Public Sub New(ByVal context As TargetContext)
            MyBase.New(context)

        End Sub

#Region "LoginBackground - UI Properties"

        ''' <summary>
        ''' Unlike the colours, the image is optional. The selector limits picks to .jpeg, .jpg and
        ''' .png files.
        ''' </summary>
        <Order(1)> _
        <Ignore("IsLocalAuth", False)> _
        <ResourceSelectorEditor([Extensions]:={".jpeg", ".jpg", ".png"}, ResourceNameProperty:="LoginBackgroundImage")> _
        Public Property LoginBackgroundImage As String

        <Order(2)> _
        <Required()> _
        <Ignore("IsLocalAuth", False)> _
        <ColorEditor(AllowTransparency:=False)> _
        Public Property LoginPrimaryColor As String

        <Order(3)> _
        <Required()> _
        <Ignore("IsLocalAuth", False)> _
        <ColorEditor(AllowTransparency:=False)> _
        Public Property LoginTextColor As String

#End Region

#Region "UI - UI Properties"

        ''' <summary>
        ''' Order numbering restarts at 1 in this region.
        ''' </summary>
        <Order(1)> _
        <Required()> _
        <ColorEditor(AllowTransparency:=False)> _
        Public Property UiPrimaryColor As String

        <Order(2)> _
        <Required()> _
        <ColorEditor(AllowTransparency:=False)> _
        Public Property UiTextColor As String

#End Region

        Private Function IsLocalAuth() As Boolean

            Return Sydatra.Client.Environment.ClientEnvironment.AuthenticationMode = Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.Local

        End Function

        Public Overrides Sub Load()
            MyBase.Load()

            ' The "Primary" properties map to BackgroundColor on both Ui and Login. The ThemeUIO
            ' constructor creates both parts, so a freshly built target has no null parts here.
            Me.UiPrimaryColor = Me.Target.Ui.BackgroundColor
            Me.UiTextColor = Me.Target.Ui.TextColor

            Me.LoginBackgroundImage = Me.Target.Login.BackgroundImage
            Me.LoginPrimaryColor = Me.Target.Login.BackgroundColor
            Me.LoginTextColor = Me.Target.Login.TextColor
        End Sub

        Public Overrides Sub Save()
            MyBase.Save()

            Me.Target.Ui.BackgroundColor = Me.UiPrimaryColor
            Me.Target.Ui.TextColor = Me.UiTextColor

            Me.Target.Login.BackgroundImage = Me.LoginBackgroundImage
            Me.Target.Login.BackgroundColor = Me.LoginPrimaryColor
            Me.Target.Login.TextColor = Me.LoginTextColor
        End Sub

    End Class

End Namespace
