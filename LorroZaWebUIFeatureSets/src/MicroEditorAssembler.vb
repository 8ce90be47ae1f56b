' Builds the editor list for one feature from two sources: public properties carrying a
' MicroEditor attribute, then Flex values that have a handler with an editor, so property editors
' come first in the result. For each editor found it activates the editor with the new details,
' raises the editor modules' load event, adds the details, then raises load-complete, so modules
' see the details both before and after they join the list.
Imports System.Reflection

Public Class MicroEditorAssembler
    Implements IEditorAssembler

    Public Function GetEditors(feature As IFeature) As EditorDetailsCollection Implements IEditorAssembler.GetEditors
        Dim editors As New EditorDetailsCollection
        For Each detail In GetEditorsFromProperties(feature)
            editors.Add(detail)
        Next
        For Each detail In GetEditorsFromFlexMaps(feature)
            editors.Add(detail)
        Next
        Return editors
    End Function
    Private Function GetEditorsFromProperties(feature As IFeature) As IList(Of EditorDetails)
        Dim editor As MicroEditor = Nothing
        Dim editors As New List(Of EditorDetails)
        Dim details As PropEditorDetails = Nothing
        For Each prop In feature.GetType.GetProperties()
            editor = GetEditorFromProperty(feature, prop)
            If editor IsNot Nothing Then
                details = New PropEditorDetails(feature, editor, prop)
                Dim args As Modules.EditorModuleEventArgs _
                    = New Modules.EditorModuleEventArgs(feature, editor, details)
                editor.Activate(feature, details)
                Modules.EditorModules.ExecuteLoad(args)
                editors.Add(details)
                Modules.EditorModules.ExecuteLoadComplete(args)
            End If
        Next
        Return editors
    End Function
    Private Function GetEditorsFromFlexMaps(feature As IFeature) As IList(Of EditorDetails)
        Dim editor As MicroEditor = Nothing
        Dim editors As New List(Of EditorDetails)
        Dim details As FlexEditorDetails = Nothing
        ' Only names present in both Flex.Values and Flex.Handlers yield editors; a value without
        ' a handler, or a handler whose Editor is Nothing, is skipped.
        For Each flexName In feature.Flex.Values.Keys
            If feature.Flex.Handlers.ContainsKey(flexName) Then
                Dim handler = feature.Flex.Handlers(flexName)
                If handler.Editor IsNot Nothing Then
                    details = New FlexEditorDetails(feature, handler.Editor, flexName)
                    Dim args As Modules.EditorModuleEventArgs _
                        = New Modules.EditorModuleEventArgs(feature, handler.Editor, details)
                    handler.Editor.Activate(feature, details)
                    Modules.EditorModules.ExecuteLoad(args)
                    editors.Add(details)
                    Modules.EditorModules.ExecuteLoadComplete(args)
                End If
            End If
        Next
        Return editors
    End Function
    Private Function GetEditorFromProperty(feature As IFeature, info As PropertyInfo) As MicroEditor
        Dim result As MicroEditor = Nothing
        ' The lookup includes inherited attributes; when several match, the first returned is
        ' used, and a property without one yields Nothing so the caller skips it.
        If info.GetCustomAttributes(GetType(MicroEditor), True).Length > 0 Then
            result = info.GetCustomAttributes(GetType(MicroEditor), True)(0)
        End If
        Return result
    End Function
End Class
