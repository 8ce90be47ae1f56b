Imports PasswordServiceError = LorroZa.Services.Security.IPasswordService.Error

Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of the password service
    ''' contract's error, whose message the account pages show.
    ''' </summary>
    Friend Enum PasswordError
        NOT_ALLOWED = PasswordServiceError.PasswordIsWeak
        PASSWORD_NOT_DIFFERENT = PasswordServiceError.PasswordNotDifferent
        RESET_CODE_EXPIRED = PasswordServiceError.ResetCodeExpired
        RESET_CODE_NOT_FOUND = PasswordServiceError.ResetCodeNotFound
        USER_NOT_FOUND = PasswordServiceError.UserNotFound
        USER_PASSWORD_INCORRECT = PasswordServiceError.PasswordIncorrect
    End Enum

End Namespace
