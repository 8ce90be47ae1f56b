Namespace Charts
    ''' <summary>
    ''' The codes of the errors that a chart's arbiter reports and its features map to properties.
    ''' </summary>
    Public Enum ErrorCodes
        ItemContextCanvasInvalid = 1
    End Enum
End Namespace
