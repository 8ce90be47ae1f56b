Imports UserError = LorroZa.Services.Security.IUserService.Error

Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of
    ''' the user service contract's error that the user editor maps to its field.
    ''' </summary>
    Friend Enum UserValidationFaults
        DepartmentTooLong = UserError.InvalidDepartment
        DescriptionTooLong = UserError.DescriptionTooLong
        EmailInvalid = UserError.EmailInvalid
        EmailInvalidDomain = UserError.EmailDomainNotAllowed
        EmailNotUnique = UserError.EmailNotUnique
        EmailRequired = UserError.EmailRequired
        FirstNameTooLong = UserError.FirstNameTooLong
        LastNameTooLong = UserError.LastNameTooLong
        NameNotUnique = UserError.NameNotUnique
        NameRequired = UserError.NameRequired
        NameTooLong = UserError.NameTooLong
        TitleTooLong = UserError.InvalidTitle
    End Enum

End Namespace
