Public Class ArbiterAttribute

#Region " Properties "

    Private _transformedInstance As Object = Nothing
    Private _transformedSource As Object = Nothing
    Private _transformedType As Type = Nothing
    Public Property Value As Object
    Public Property ValueType As String

#End Region

#Region " Methods "

    ''' <summary>
    ''' Resolved from the ValueType name on every call.
    ''' </summary>
    Public Function GetValueType() As Type
        GetValueType = Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(ValueType, True)
    End Function

    Public Function GetValue(Of T)() As T
        GetValue = Nothing
        ' An exact type match is a plain cast. Any other target type goes through a transformer.
        If GetValueType.Equals(GetType(T)) Then
            GetValue = CType(Value, T)
        Else
            GetValue = Transform(Of T)()
        End If
    End Function

#End Region

#Region " Helper Methods "

    ''' <summary>
    ''' The first non-null transform result is cached for the current Value and target type and returned
    ''' by later calls without asking a transformer again. With no transformer it returns the default of T.
    ''' </summary>
    Private Function Transform(Of T)() As T
        Transform = Nothing
        Dim transformer As IArbiterAttributeTransformer = Nothing
        If _transformedInstance Is Nothing OrElse Not Object.ReferenceEquals(_transformedSource, Value) OrElse Not GetType(T).Equals(_transformedType) Then
            _transformedInstance = Nothing
            _transformedSource = Value
            _transformedType = GetType(T)
            transformer = ArbiterAttributeTransformers.GetInstance(GetValueType, GetType(T))
            If transformer IsNot Nothing Then
                _transformedInstance = transformer.Transform(Me)
            End If
        End If
        If _transformedInstance IsNot Nothing Then Return CType(_transformedInstance, T)
    End Function

#End Region

End Class
