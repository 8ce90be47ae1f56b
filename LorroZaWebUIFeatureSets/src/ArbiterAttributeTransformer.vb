''' <summary>
''' Default transformers for a source type, or a source and destination pair, whose Transform
''' returns Nothing until a subclass overrides it, as ArbiterAttributeTransformTarget does.
''' </summary>
Public Class ArbiterAttributeTransformer(Of TSource)
    Implements IArbiterAttributeTransformer

    Public Overridable Function Transform(attribute As ArbiterAttribute) As Object Implements IArbiterAttributeTransformer.Transform
        Return Nothing
    End Function
End Class

Public Class ArbiterAttributeTransformer(Of TSource, TDestination)
    Implements IArbiterAttributeTransformer

    Public Overridable Function Transform(attribute As ArbiterAttribute) As Object Implements IArbiterAttributeTransformer.Transform
        Return Nothing
    End Function
End Class
