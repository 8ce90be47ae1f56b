' Base for features that edit a subset of a theme's colors, with the subclass choosing the subset
' through Include. Load, Save and OnRegisterFlexHandlers all walk the same filtered set through
' IterateColors. Each uses the color's Id as the Flex key, so a color's registered editor, the
' value loaded into it and the value saved back stay paired.
Imports LorroZa.Services.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports Sydatra.Client
Imports LorroZa.Services
Imports Sydatra.Services
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports Modifiers = LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Themes
Public MustInherit Class ThemeColorsFeature
    Inherits Feature(Of ThemeUIO)

    Protected Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    Public Overrides Sub Load()
        IterateColors(
            Sub(color)
                Flex.SetValue(color.Id, color.Value)
            End Sub)
    End Sub

    Public Overrides Sub Save()
        IterateColors(
            Sub(color)
                ' The value is written back by Id into Target.Colors, so each included color's Id
                ' must be a key of that collection.
                Target.Colors(color.Id).Value = Flex.GetValue(Of String)(color.Id)
            End Sub)
    End Sub

    Public Overrides Sub OnRegisterFlexHandlers(e As RegisterFlexHandlerArgs)
        IterateColors(
            Sub(color)
                e.AddEditor(Of String)(color.Id, GetEditor(color), GetModifiers(color))
            End Sub)
    End Sub

    ''' <summary>
    ''' IterateColors applies this filter, so returning False hides a color from loading, saving and
    ''' editing alike.
    ''' </summary>
    Protected MustOverride Function Include(ByVal color As ThemeColorUIO) As Boolean
    Protected Overridable Function AllowThemeColors(color As ThemeColorUIO) As Boolean
        Return color.AllowTheme
    End Function

    Protected Overridable Function AllowTransparent(color As ThemeColorUIO) As Boolean
        Return color.AllowTransparent
    End Function

    Protected Sub IterateColors(callback As Action(Of ThemeColorUIO))
        For Each color In Target.Colors.Values
            If Include(color) Then
                callback(color)
            End If
        Next
    End Sub

    Protected Function GetEditor(color As ThemeColorUIO) As ColorEditor
        Return New ColorEditor With {
            .AllowInlineColors = True,
            .AllowThemeColors = AllowThemeColors(color),
            .AllowTransparent = AllowTransparent(color),
            .TargetTheme = 3
        }
    End Function

    Protected Function GetModifiers(color As ThemeColorUIO) As Modifiers.EditorModifier()

        ' For Id "accent" and Description "Main", the label text is "accent" inside the orange
        ' div, followed by "Main".
        Dim descriptionText = String.Format("<div style=""color: var(--veldemex-system-orange);"">{0}</div>{1}", color.Id, color.Description)

        Dim list As New List(Of Modifiers.EditorModifier)
        list.Add(New Modifiers.Category(color.Category))
        list.Add(New Modifiers.Label(color.Name, descriptionText))

        ' Only colors flagged IsRequired get the Required modifier, while Category and Label are
        ' added for every color.
        If color.IsRequired Then
            list.Add(New Modifiers.Required())
        End If

        Return list.ToArray()

    End Function
End Class
End Namespace
