''' <summary>
''' represents an attribute on a feature that can be serialized
''' </summary>
Public Class ArbiterAttribute(Of T)
    Inherits ArbiterAttribute

    ''' <summary>
    ''' Reading casts the untyped base Value back to T, and writing stores the result of
    ''' ProcessValue rather than the value assigned.
    ''' </summary>
    Public Shadows Property Value As T
        Get
            Return DirectCast(MyBase.Value, T)
        End Get
        Set(value As T)
            MyBase.Value = ProcessValue(value)
        End Set
    End Property

    Public Function ProcessValue(value As T) As T
        Dim _value As Object = value

        ' Only when T is exactly TargetContext does the engine run its Save action and store its
        ' result; other types pass through unchanged.
        If GetType(T).Equals(GetType(TargetContext)) Then
            _value = Modules.FeatureSetEngine.Process(TryCast(value, TargetContext), Modules.FeatureSetEngineAction.Save, False)
        End If

        Return DirectCast(_value, T)
    End Function
End Class
