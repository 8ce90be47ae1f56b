Imports ColumnError = LorroZa.Services.Extensions.IColumnService.Error
Imports GroupError = LorroZa.Services.Extensions.ISearchGroupService.Error

Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of
    ''' the contract's error that its callers read (the column and search group services' Error, a
    ''' column's data asking for confirmation as ColumnHasData), else ServiceException's own.
    ''' </summary>
    Friend Enum ServiceStatus
        BadRequest = GroupError.InvalidGroupName
        BizValidation = GroupError.EntityTypeRequired
        ColumnNotFound = ColumnError.ColumnNotFound
        ColumnNotUnique = ColumnError.ColumnNotUnique
        ColumnTypeNotFound = ColumnError.ColumnTypeNotFound
        ConfirmationRequired = ColumnError.ColumnHasData
        DuplicateCustomID = ColumnError.DuplicateCustomID
        DuplicateDatabaseName = ColumnError.DuplicateDatabaseName
        EntityNotFound = Sydatra.Server.Services.ServiceException.Codes.NotFound
        ExtensionNotFound = ColumnError.ExtensionNotFound
        InvalidCustomID = ColumnError.InvalidCustomID
        InvalidDatabaseName = ColumnError.InvalidDatabaseName
        InvalidDescription = ColumnError.InvalidDescription
        InvalidName = ColumnError.InvalidName
        NameRequired = ColumnError.NameRequired
        NotFound = GroupError.GroupNotFound
        TooManyColumns = ColumnError.TooManyColumns
        UnexpectedError = Sydatra.Server.Services.ServiceException.INTERNAL_ERROR
        ViewNotFound = ColumnError.ViewNotFound
    End Enum

End Namespace
