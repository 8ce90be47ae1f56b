''' <summary>
''' Base for editor details of a single value: subclasses supply reading, writing and the value
''' type, and this class caches the label and the value type on first read. The label comes from a
''' LabelResolver, not from the GetLabel override, and GetValueType is called again on each read
''' while it returns Nothing.
''' </summary>
Public MustInherit Class MicroEditorDetails
    Inherits EditorDetails

    Private _label As String = Nothing
    Private _name As String = Nothing
    Private _valueType As Type = Nothing

    Public MustOverride Function GetValue() As Object
    Public MustOverride Sub SetValue(value As Object)

    Protected MustOverride Function GetLabel() As String
    Protected MustOverride Function GetValueType() As Type

    Public Sub New(feature As IFeature, editor As MicroEditor)
        MyBase.New(feature, editor)
        ' Runs before any subclass constructor body, so the id is assigned from whatever Name
        ' holds at this point.
        AssignUniqueId(Name)
    End Sub

    Public Shadows ReadOnly Property Editor As MicroEditor
        Get
            Return DirectCast(MyBase.Editor, MicroEditor)
        End Get
    End Property

    Public ReadOnly Property ValueType As Type
        Get
            EnsureValueType()

            Return _valueType
        End Get
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Protected Set(value As String)
            _name = value
        End Set
    End Property

    Public ReadOnly Property Label As String
        Get
            EnsureLabel()

            Return _label
        End Get
    End Property

    Public Function GetValue(Of T)() As T
        ' DirectCast needs the stored value to already be of type T.
        Return DirectCast(GetValue(), T)
    End Function

    Private Sub EnsureLabel()
        If _label Is Nothing Then
            _label = New ResourceResolvers.LabelResolver(Feature, Me).Resolve(Editor)
        End If
    End Sub

    Private Sub EnsureValueType()
        If _valueType Is Nothing Then
            _valueType = GetValueType()
        End If
    End Sub
End Class
