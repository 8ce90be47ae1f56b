Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the group service answers (ServiceException.Code). The group
    ''' form maps DUPLICATE (4) to its name field and FORBIDDEN (7) to its membership.
    ''' </summary>
    Friend Enum ErrorType
        UNKNOWN
        NOT_FOUND
        INVALID_PARAMETER
        TOO_LONG
        DUPLICATE = 4
        FORBIDDEN = 7
    End Enum

End Namespace
