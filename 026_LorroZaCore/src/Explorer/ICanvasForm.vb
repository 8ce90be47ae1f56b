Imports LorroZa.Core.Canvas

Namespace Explorer

    ''' <summary>
    ''' Exposes the CanvasDocument the form displays.
    ''' </summary>
    Public Interface ICanvasForm
        ReadOnly Property Document As CanvasDocument
    End Interface

End Namespace
