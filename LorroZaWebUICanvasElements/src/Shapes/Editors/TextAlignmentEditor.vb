' Supplies the fixed choices for a list editor that sets text alignment. The alignment kind given
' to the constructor decides whether the list holds horizontal or vertical options.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Shapes.Editors
    Public Class TextAlignmentEditor
        Inherits ListEditorBase

        Enum AlignmentType
            Horizontal
            Vertical
        End Enum

        Private ReadOnly SelectedAlignment As AlignmentType

        Public Sub New(alignment As AlignmentType)
            Me.SelectedAlignment = alignment

        End Sub

        Protected Overrides Sub PopulateList(list As List(Of ListItem))
            If Me.SelectedAlignment = AlignmentType.Horizontal Then
                list.Add(New ListItem("Left", "left"))
                list.Add(New ListItem("Center", "center"))
                list.Add(New ListItem("Right", "right"))
            Else
                ' Vertical values are flexbox keywords rather than text-align values, so Top maps
                ' to flex-start and Bottom to flex-end, while Middle shares center with the
                ' horizontal set.
                list.Add(New ListItem("Top", "flex-start"))
                list.Add(New ListItem("Middle", "center"))
                list.Add(New ListItem("Bottom", "flex-end"))
            End If

        End Sub
    End Class
End NameSpace
