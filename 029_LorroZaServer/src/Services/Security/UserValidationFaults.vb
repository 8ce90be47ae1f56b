Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum UserValidationFaults
        DepartmentTooLong
        DescriptionTooLong
        EmailInvalid
        EmailInvalidDomain
        EmailNotUnique
        EmailRequired
        FirstNameTooLong
        LastNameTooLong
        NameNotUnique
        NameRequired
        NameTooLong
        TitleTooLong
    End Enum

End Namespace
