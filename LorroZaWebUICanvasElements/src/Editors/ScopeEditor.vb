' Supplies a list editor whose four scope choices, from Global to Entity and Descendants, each
' pair a display label with an integer value from 0 to 3.
Namespace Editors


Public Class ScopeEditor
    Inherits FeatureSets.Editors.ListEditorBase

    Protected Overrides Sub PopulateList(list As List(Of FeatureSets.Editors.ListItem))
        list.Add(New FeatureSets.Editors.ListItem("Global", 0))
        list.Add(New FeatureSets.Editors.ListItem("Descendants Only", 1))
        list.Add(New FeatureSets.Editors.ListItem("Entity Only", 2))
        list.Add(New FeatureSets.Editors.ListItem("Entity and Descendants", 3))
    End Sub
End Class

End Namespace
