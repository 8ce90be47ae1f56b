Namespace Services.Variables

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceErrorCodes
        EntityNotFound
        InvalidDescription
        InvalidInput
        InvalidValue
        ServerException
    End Enum

End Namespace
