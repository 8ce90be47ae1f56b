''' <summary>
''' Registers editors and typed value slots on a feature's Flex store, keyed by id.
''' RegisterFlexHandlerArgs wraps a Feature. Its AddEditor first makes sure a FlexValue slot
''' recording the value type exists for the id, then creates or replaces the FlexHandler that pairs
''' the id with a MicroEditor and its modifiers. FlexValue holds an id, a value and a type name,
''' FlexValue(Of T) adds a typed Value, and FlexMap ties a value to its handler.
''' </summary>
Public Class FlexHandler

    Public Sub New(id As String, editor As MicroEditor)
        Me.ID = id
        _Editor = editor
    End Sub

    ''' <summary>
    ''' The list is empty just after the other constructor runs, so inserting at index 0 keeps the
    ''' modifiers in the order they were passed.
    ''' </summary>
    Public Sub New(id As String, editor As MicroEditor, ParamArray modifiers As Editors.Modifiers.EditorModifier())
        Me.New(id, editor)
        Me.Modifiers.InsertRange(0, modifiers)
    End Sub

    Public Property ID As String
    Public ReadOnly Property Editor As MicroEditor
    Public ReadOnly Property Modifiers As New List(Of Editors.Modifiers.EditorModifier)

End Class

Public Class FlexHandlerCollection
    Inherits Dictionary(Of String, FlexHandler)
End Class

Public Class FlexMap

    Public Sub New(id As String, value As FlexValue, handler As FlexHandler)
        Me.ID = id
        Me.Value = value
        Me.Handler = handler
    End Sub

    Public Property ID As String
    Public Property Value As FlexValue
    Public Property Handler As FlexHandler

End Class

Public Class FlexValue

    Public Sub New()
        'Intentionally empty
    End Sub

    Public Sub New(id As String, value As Object)
        Me.ID = id
        Me.Value = value
        ' With a Nothing value no runtime type can be read, so ValueType stays Nothing.
        If value IsNot Nothing Then
            Me.ValueType = value.GetType.FullName.ToString
        End If
    End Sub

    ''' <summary>
    ''' Records only the declared type; Value is left Nothing, which makes an empty slot to be
    ''' filled later.
    ''' </summary>
    Public Sub New(id As String, type As Type)
        Me.ID = id
        Me.Value = Value
        Me.ValueType = type.FullName.ToString
    End Sub

    Public Sub New(id As String, value As Object, type As Type)
        Me.ID = id
        Me.Value = value
        Me.ValueType = type.FullName.ToString
    End Sub

    Public Property ID As String
    Public Property Value As Object
    Public Property ValueType As String

End Class

Public Class FlexValue(Of T)
    Inherits FlexValue

    Public Sub New(id As String, value As T)
        MyBase.New(id, CType(value, Object))
        ' Here Value is the T-typed shadowing property. The base Value already holds the boxed
        ' value from the base constructor, so the two start equal but do not follow each other's
        ' later writes.
        Me.Value = value
        ' Uses the full name of T, as the base constructors record.
        Me.ValueType = GetType(T).FullName
    End Sub

    ''' <summary>
    ''' Code that holds this object as a plain FlexValue sees the base Object Value, not this one.
    ''' </summary>
    Public Shadows Property Value As T

End Class

Public Class FlexValueCollection
    Inherits Dictionary(Of String, FlexValue)

    ''' <summary>
    ''' Keys by the value's ID, so a repeated ID throws just as Dictionary.Add does.
    ''' </summary>
    Public Sub Add(value As FlexValue)
        MyBase.Add(value.ID, value)
    End Sub

End Class

Public Class RegisterFlexHandlerArgs

    Public Sub New(feature As Feature)
        _Feature = feature
    End Sub

    Public ReadOnly Property Feature As Feature

    ''' <summary>
    ''' An existing value slot is kept while the handler is replaced, so registering an id again
    ''' with a different T leaves the first ValueType in place.
    ''' </summary>
    Public Sub AddEditor(Of T)(id As String, editor As MicroEditor, ParamArray modifiers As Editors.Modifiers.EditorModifier())
        AddValue(Of T)(id)
        If Feature.Flex.Handlers.ContainsKey(id) Then
            Feature.Flex.Handlers(id) = New FlexHandler(id, editor, modifiers)
            Return
        End If
        Feature.Flex.Handlers.Add(id, New FlexHandler(id, editor, modifiers))
    End Sub

    ''' <summary>
    ''' Same as the generic overload, with the value type given at run time.
    ''' </summary>
    Public Sub AddEditor(type As Type, id As String, editor As MicroEditor, ParamArray modifiers As Editors.Modifiers.EditorModifier())
        AddValue(id, type)
        If Feature.Flex.Handlers.ContainsKey(id) Then
            Feature.Flex.Handlers(id) = New FlexHandler(id, editor, modifiers)
            Return
        End If
        Feature.Flex.Handlers.Add(id, New FlexHandler(id, editor, modifiers))
    End Sub

    Private Sub AddValue(Of T)(id As String)
        If Not Feature.Flex.Values.ContainsKey(id) Then
            Feature.Flex.Values.Add(New FlexValue(id, GetType(T)))
        End If
    End Sub

    Private Sub AddValue(id As String, type As Type)
        If Not Feature.Flex.Values.ContainsKey(id) Then
            Feature.Flex.Values.Add(New FlexValue(id, type))
        End If
    End Sub

End Class
