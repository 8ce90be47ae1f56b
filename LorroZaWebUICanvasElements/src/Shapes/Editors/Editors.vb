' Two list editors fill a choice list by overriding PopulateList, each adding fixed label and
' value pairs in a set order.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Shapes.Editors

    Public Class BorderStyleEditor
        Inherits ListEditorBase

        Protected Overrides Sub PopulateList(list As List(Of ListItem))
            ' The values are the CSS border-style keywords none, dashed, dotted and solid.
            list.Add(New ListItem("None", "none"))
            list.Add(New ListItem("Dashed", "dashed"))
            list.Add(New ListItem("Dotted", "dotted"))
            list.Add(New ListItem("Solid", "solid"))
        End Sub

    End Class

    Public Class LineCapStyleAttribute
        Inherits ListEditorBase

        Protected Overrides Sub PopulateList(list As List(Of ListItem))
            ' The values are the numeric strings 0 to 3, in the order shown.
            list.Add(New ListItem("None", "0"))
            list.Add(New ListItem("Circle", "1"))
            list.Add(New ListItem("Square", "2"))
            list.Add(New ListItem("Triangle", "3"))
        End Sub
    End Class

End Namespace
