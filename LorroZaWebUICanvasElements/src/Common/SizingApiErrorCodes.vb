Namespace Common
    ''' <summary>
    ''' The codes of the errors about an image button's image and action, as HTTP names them.
    ''' </summary>
    Public Enum SizingApiErrorCodes
        NotFound = 404
        Conflict = 409
    End Enum
End Namespace
