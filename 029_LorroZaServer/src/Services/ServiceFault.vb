Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceFault
        ActionBlocked
        BadRequest
        Conflict
        FileVersionNotSupported
        InvalidData
        InvalidFile
        NotFound
    End Enum

End Namespace
