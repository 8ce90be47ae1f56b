Namespace Services.Themes

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceExceptionCodes
        FileNotValid
        ValueNotFound
        ValueNotUnique
        ValueNotValid
    End Enum

End Namespace
