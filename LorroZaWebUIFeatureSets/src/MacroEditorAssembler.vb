''' <summary>
''' Builds editor details from a MacroEditor attribute on the feature's class. If one is found, it
''' is activated against the feature and returned as the only entry; otherwise the result is an
''' empty collection.
''' </summary>
Public Class MacroEditorAssembler
    Implements IEditorAssembler

    Public Function GetEditors(feature As IFeature) As EditorDetailsCollection Implements IEditorAssembler.GetEditors
        Dim editor As MacroEditor = GetEditor(feature)
        Dim result As New EditorDetailsCollection
        If editor IsNot Nothing Then
            editor.Activate(feature)
            result.Add(New EditorDetails(feature, editor))
        End If
        Return result
    End Function

    Private Function GetEditor(feature As IFeature) As MacroEditor
        GetEditor = Nothing
        If HasEditor(Of MacroEditor)(feature) Then
            ' GetCustomAttributes creates new attribute instances on each call, so Activate fills
            ' a fresh MapToErrors each time rather than adding to an earlier one.
            GetEditor = feature.GetType.GetCustomAttributes(GetType(MacroEditor), True)(0)
        End If
    End Function

    Private Shared Function HasEditor(Of T As Editor)(feature As IFeature) As Boolean
        Return feature.GetType.GetCustomAttributes(GetType(T), True).Length > 0
    End Function

End Class
