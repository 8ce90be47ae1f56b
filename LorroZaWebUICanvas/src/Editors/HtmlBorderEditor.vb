' Drop-down of border styles, each value a CSS border-style keyword.
Namespace Editors
Public Class HtmlBorderEditor
    Inherits FeatureSets.Editors.ListEditorBase

    Protected Overrides Sub PopulateList(list As List(Of FeatureSets.Editors.ListItem))
        ' Entries appear in the order added: none first, then the remaining styles alphabetically;
        ' each value is the lowercase keyword a style rule takes directly.
        list.Add(New FeatureSets.Editors.ListItem("None", "none"))
        list.Add(New FeatureSets.Editors.ListItem("Dashed", "dashed"))
        list.Add(New FeatureSets.Editors.ListItem("Dotted", "dotted"))
        list.Add(New FeatureSets.Editors.ListItem("Double", "double"))
        list.Add(New FeatureSets.Editors.ListItem("Groove", "groove"))
        list.Add(New FeatureSets.Editors.ListItem("Inset", "inset"))
        list.Add(New FeatureSets.Editors.ListItem("Outset", "outset"))
        list.Add(New FeatureSets.Editors.ListItem("Ridge", "ridge"))
        list.Add(New FeatureSets.Editors.ListItem("Solid", "solid"))
    End Sub
End Class
End Namespace
