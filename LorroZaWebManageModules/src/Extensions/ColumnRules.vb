Imports LorroZa.Services.Extensions

Namespace Extensions

    ''' <summary>
    ''' The column service's error codes (IColumnService.Error) under the names that the column
    ''' features map onto their fields (MapErrorCodes).
    ''' </summary>
    Public NotInheritable Class ColumnRules

        ''' <summary>
        ''' Gives each column service error code a local name by taking its value straight from
        ''' IColumnService.Error, so a service code converts to this enum with a plain cast and no
        ''' lookup table. A new service code gets no local name until a member is added here.
        ''' </summary>
        Public Enum ErrorCodes
            CustomIDExists = IColumnService.Error.DuplicateCustomID
            CustomIDRequired = IColumnService.Error.InvalidCustomID
            DatabaseNameExists = IColumnService.Error.DuplicateDatabaseName
            DatabaseNameRequired = IColumnService.Error.InvalidDatabaseName
            DescriptionMaxLength = IColumnService.Error.InvalidDescription
            LabelRequired = IColumnService.Error.LabelRequired
            ListID = IColumnService.Error.ListRequired
            ListNotFound = IColumnService.Error.ListNotFound
            MaxValue = IColumnService.Error.InvalidMaxConstraint
            MinValue = IColumnService.Error.InvalidMinConstraint
            ''' <summary>
            ''' NameExists takes the value of InvalidName; the local and service names differ here,
            ''' as they also do for ListID and TypeID.
            ''' </summary>
            NameExists = IColumnService.Error.InvalidName
            NameRequired = IColumnService.Error.NameRequired
            NotUniqueable = IColumnService.Error.ColumnNotUnique
            TypeID = IColumnService.Error.ColumnTypeNotFound
        End Enum

    End Class

End Namespace
