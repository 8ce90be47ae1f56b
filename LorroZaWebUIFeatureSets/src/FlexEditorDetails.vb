''' <summary>
''' Editor details bound to one flex value of the feature, named by the flex id. Reads and writes go
''' through Feature.Flex.Values under that name, modifiers come from the handler with the same name,
''' and the value type is resolved from the stored type name. A missing entry gives Nothing for the
''' value and the type and an empty modifier list, and a write to it is dropped.
''' </summary>
Public Class FlexEditorDetails
    Inherits MicroEditorDetails

    Public Sub New(feature As IFeature, editor As MicroEditor, flexId As String)
        MyBase.New(feature, editor)
        Name = flexId
    End Sub

    Public Overrides Function GetValue() As Object
        Dim value As Object = Nothing

        If Feature.Flex.Values.ContainsKey(Name) Then
            value = Feature.Flex.Values(Name).Value
        End If

        Return value
    End Function

    Public Overrides Sub SetValue(value As Object)
        If Feature.Flex.Values.ContainsKey(Name) Then
            Feature.Flex.Values(Name).Value = value
        End If
    End Sub

    Protected Overrides Function GetModifiers() As List(Of Editors.Modifiers.EditorModifier)
        Dim _modifiers As List(Of Editors.Modifiers.EditorModifier)

        If Not Feature.Flex.Handlers.ContainsKey(Name) Then
            _modifiers = New List(Of Editors.Modifiers.EditorModifier)
        Else
            _modifiers = Feature.Flex.Handlers(Name).Modifiers
        End If

        Return _modifiers
    End Function

    Protected Overrides Function GetLabel() As String
        Throw New NotImplementedException()
    End Function

    Protected Overrides Function GetValueType() As Type
        Dim valueType As Type = Nothing

        If Feature.Flex.Values.ContainsKey(Name) Then
            ' Type.GetType returns Nothing when the stored type name cannot be resolved.
            valueType = Type.GetType(Feature.Flex.Values(Name).ValueType)
        End If

        Return valueType
    End Function
End Class
