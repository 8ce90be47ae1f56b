Imports LorroZa.Core.Canvas

Namespace Explorer

    ''' <summary>
    ''' Exposes the CanvasDocument the form displays and the extension it is tied to.
    ''' </summary>
    Public Interface ICanvasForm
        ReadOnly Property Document As CanvasDocument
        ReadOnly Property Extension As Extensions.Extension
        Sub SetExtension(ext As Extensions.Extension)
    End Interface

End Namespace
