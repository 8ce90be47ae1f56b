' Edits a theme's general settings (name, code editor theme, and the dark, default, enabled and
' extended flags) together with the theme colors that have no group. Load and Save first run
' ThemeColorsFeature's own Load and Save, then copy the six properties between the editor and the
' target. The Include override selects colors whose Group is null, empty or whitespace, which
' leaves grouped colors to the group-specific features.
Imports LorroZa.Web.Resources
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Themes
<ResourceAssignment(GetType(Features), "Theme")>
Public Class GeneralFeature
    Inherits ThemeColorsFeature

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ' Properties
    <Order(0)>
    <Required()>
    <StringEditor()>
    <MapErrorCodes(0)>
    Public Property Name As String

    <Order(1)>
    <CodeThemesEditor()>
    Public Property EditorTheme As String

    <Order(2)>
    <BooleanEditor("Yes", "No")>
    Public Property IsDark As Boolean

    ''' <summary>
    ''' IsDefault and IsEnabled are tied through Lock to the private IsCurrentDefault, which returns
    ''' the target's IsDefault value.
    ''' </summary>
    <Order(3)>
    <Lock("IsCurrentDefault", True)>
    <BooleanEditor("Yes", "No")>
    Public Property IsDefault As Boolean

    <Order(4)>
    <Lock("IsCurrentDefault", True)>
    <BooleanEditor("Yes", "No")>
    Public Property IsEnabled As Boolean

    ''' <summary>
    ''' The group color features in this namespace load only when the target's IsExtended is True.
    ''' </summary>
    <OnChangePostback(False)>
    <Order(4)>
    <BooleanEditor("Yes", "No")>
    Public Property IsExtended As Boolean

    ' Methods
    Public Overrides Sub Load()
        MyBase.Load()
        Name = Target.Name
        IsDark = Target.IsDark
        IsDefault = Target.IsDefault
        IsEnabled = Target.IsEnabled
        IsExtended = Target.IsExtended
        EditorTheme = Target.EditorTheme
    End Sub

    Public Overrides Sub Save()
        MyBase.Save()
        Target.Name = Name
        Target.IsDark = IsDark
        Target.IsDefault = IsDefault
        Target.IsEnabled = IsEnabled
        Target.IsExtended = IsExtended
        Target.EditorTheme = EditorTheme
    End Sub

    Public Function GetEditorThemeList() As Object
        Return Nothing
    End Function

    ' Implementation
    Protected Overrides Function Include(color As ThemeColorUIO) As Boolean
        Return String.IsNullOrWhiteSpace(color.Group)
    End Function

    Private Function IsCurrentDefault() As Boolean
        Return Target.IsDefault
    End Function

End Class
End Namespace
