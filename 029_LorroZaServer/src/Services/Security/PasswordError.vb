Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum PasswordError
        NOT_ALLOWED
        PASSWORD_NOT_DIFFERENT
        RESET_CODE_EXPIRED
        RESET_CODE_NOT_FOUND
        USER_NOT_FOUND
        USER_PASSWORD_INCORRECT
    End Enum

End Namespace
