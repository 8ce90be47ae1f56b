' Defines a single public string constant holding the canvas namespace URI.
Namespace Canvas

    Public Module CanvasConstants
        Public Const CanvasNamespace As String = "http://schemas.contoso.example/v6.0.0/canvas"
    End Module


End Namespace
