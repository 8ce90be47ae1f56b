' Builds one color editor for each entry in the target's Colors dictionary and keeps those editors
' in step with the dictionary. OnRegisterFlexHandlers registers a String editor under each color's
' Id. Load pushes each color's Value into Flex under the same Id, and Save reads the Flex values
' back into Target.Colors. All three walk the dictionary through IterateColors, so the same set of
' Ids must be present when editors are registered and when values are loaded or saved.
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Themes
Public Class BrandingFeature
    Inherits Feature(Of BrandingUIO)

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ' Methods
    Public Overrides Sub Load()
        IterateColors(Sub(color)
                          Flex.SetValue(color.Id, color.Value)
                      End Sub)
    End Sub

    Public Overrides Sub Save()
        IterateColors(Sub(color)
                          ' The color is looked up by color.Id, not by its dictionary key, so each
                          ' entry's Id must match the key it is stored under.
                          Target.Colors(color.Id).Value = Flex.GetValue(Of String)(color.Id)
                      End Sub)
    End Sub

    Public Overrides Sub OnRegisterFlexHandlers(e As RegisterFlexHandlerArgs)
        IterateColors(Sub(color)
                          e.AddEditor(Of String)(color.Id, GetEditor(color), GetModifiers(color))
                      End Sub)
    End Sub

    ' Implementation
    Protected Sub IterateColors(ByVal callback As Action(Of BrandingColorUIO))
        For Each key In Target.Colors.Keys
            Dim color As BrandingColorUIO = Target.Colors(key)
            callback(color)
        Next
    End Sub

    Protected Function GetEditor(color As BrandingColorUIO) As ColorEditor
        Return New ColorEditor() With {
            .AllowInlineColors = True,
            .AllowThemeColors = False,
            .AllowTransparent = False,
            .TargetTheme = 3
        }
    End Function

    Protected Function GetModifiers(color As BrandingColorUIO) As EditorModifier()
        ' The label description shows the color Id in a system-orange block above the color's own
        ' description text.
        Dim description As String = $"<div style=""color: var(--veldemex-system-orange);"">{color.Id}</div>{color.Description}"
        Return New List(Of EditorModifier) From {
            New Category(color.Category),
            New Label(color.Name, description),
            New Required()
        }.ToArray
    End Function
End Class
End Namespace
