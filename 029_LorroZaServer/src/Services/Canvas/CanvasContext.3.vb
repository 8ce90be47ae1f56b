Namespace Services.Canvas


    ''' <remarks>
    ''' Every member of this piece repeats CanvasContext.vb; its guest-user rule in HasPermissions
    ''' stands there.
    ''' </remarks>
    Partial Friend NotInheritable Class CanvasContext
    End Class
End Namespace
