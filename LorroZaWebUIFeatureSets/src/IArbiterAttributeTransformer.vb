''' <summary>
''' Converts a single ArbiterAttribute into a value of any type.
''' </summary>
Public Interface IArbiterAttributeTransformer
  Function Transform(attribute As ArbiterAttribute) As Object
End Interface
