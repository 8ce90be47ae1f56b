Namespace Services.Expressions

    ''' <summary>
    ''' The codes of the errors that the expression tasks answer (ServiceException.Code). The
    ''' expressions page asks for confirmation on TaskFailure (5) and repeats the delete confirmed.
    ''' </summary>
    Friend Enum ErrorCodes
        TaskFailure = 5
    End Enum

End Namespace
