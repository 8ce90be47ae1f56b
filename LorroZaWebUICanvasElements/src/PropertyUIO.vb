''' <summary>
''' Pairs a display text with a typed value; the two subclasses fix the value to Boolean or nullable
''' Integer.
''' </summary>
Public Class BooleanPropertyUIO
    Inherits PropertyUIO(Of Boolean)
End Class

Public Class IntegerPropertyUIO
    Inherits PropertyUIO(Of Nullable(Of Integer))
End Class

Public Class PropertyUIO(Of T)

    Public Property Text As String
    Public Property Value As T

End Class
