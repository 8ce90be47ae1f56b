''' <summary>
''' String-keyed value bag; unlike ComponentAttributes, its keys match case-sensitively.
''' </summary>
Public Class ContextVariables
    Inherits Dictionary(Of String, Object)
End Class
