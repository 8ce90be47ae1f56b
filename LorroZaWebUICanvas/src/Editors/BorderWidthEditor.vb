' Drop-down of whole-pixel border widths.
Namespace Editors
Public Class BorderWidthEditor
    Inherits FeatureSets.Editors.ListEditorBase

    Private ReadOnly _min As Integer
    Private ReadOnly _max As Integer

    Public Sub New(Optional min As Integer = 1, Optional max As Integer = 50)
        _min = min
        _max = max
    End Sub

    Protected Overrides Sub PopulateList(list As List(Of FeatureSets.Editors.ListItem))
        ' Inclusive range: the defaults give 50 entries, 1 px to 50 px; min above max gives an
        ' empty list.
        For i = _min To _max
            list.Add(New FeatureSets.Editors.ListItem(i & " px", i))
        Next
    End Sub
End Class
End Namespace
