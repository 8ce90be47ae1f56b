Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceStatus
        BadRequest
        BizValidation
        ColumnNotFound
        ColumnNotUnique
        ColumnTypeNotFound
        ConfirmationRequired
        DuplicateCustomID
        DuplicateDatabaseName
        EntityNotFound
        ExtensionNotFound
        InvalidCustomID
        InvalidDatabaseName
        InvalidDescription
        InvalidName
        NameRequired
        NotFound
        TooManyColumns
        UnexpectedError
        ViewNotFound
    End Enum

End Namespace
