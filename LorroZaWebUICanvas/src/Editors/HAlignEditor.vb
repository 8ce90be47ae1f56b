' Drop-down of horizontal alignment choices.
Namespace Editors
Public Class HAlignEditor
    Inherits FeatureSets.Editors.ListEditorBase

    Protected Overrides Sub PopulateList(list As List(Of FeatureSets.Editors.ListItem))
        ' Values are lowercase, matching CSS text-align keywords; labels are capitalised for
        ' display.
        list.Add(New FeatureSets.Editors.ListItem("Right", "right"))
        list.Add(New FeatureSets.Editors.ListItem("Left", "left"))
        list.Add(New FeatureSets.Editors.ListItem("Center", "center"))
    End Sub
End Class
End Namespace
