''' <summary>
''' Names shared by the canvas elements' data contracts.
''' </summary>
Public NotInheritable Class CanvasElement

    ''' <summary>
    ''' The namespace of the elements' serialized form; saved canvases carry it, so it stays as it is.
    ''' </summary>
    Public Const CanvasNS As String = "http://schemas.vendor.example/v6.0.0/canvas"

    Private Sub New()
    End Sub

End Class
