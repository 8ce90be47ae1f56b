''' <summary>
''' Turns an attribute holding a TargetContext into that context's arbiter target, after loading the
''' context through the feature set engine; with no context it returns Nothing.
''' </summary>
Public Class ArbiterAttributeTransformTarget
    Inherits ArbiterAttributeTransformer(Of TargetContext)

    Public Overrides Function Transform(attribute As ArbiterAttribute) As Object
        Dim transformed As Object = Nothing
        Dim target As TargetContext = attribute.GetValue(Of TargetContext)()

        If target IsNot Nothing Then
            Modules.FeatureSetEngine.Process(target, Modules.FeatureSetEngineAction.Load, False)
            transformed = target.Arbiter.Target
        End If

        Return transformed
    End Function
End Class
