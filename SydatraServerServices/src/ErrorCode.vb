''' <summary>
''' Codes of the errors that a service answers for a request's values (ServiceException.Code): each the code
''' of the contract's error that its callers read, the column service's, which the column editor maps to its
''' fields, and the colour service's.
''' </summary>
Public Enum ErrorCode
    InvalidParameter = 14 ' IColumnService.Error.InvalidMinConstraint
    InvalidParameterFormat = 13 ' IColumnService.Error.InvalidMaxConstraint
    InvalidCharacters = 10 ' IColumnService.Error.InvalidFormat
    InvalidProperty = 5 ' IColorService.Error.InvalidColorsFile
    ParameterRequired = 16 ' IColumnService.Error.LabelRequired
    ParameterTooLong = 11 ' IColumnService.Error.InvalidIcon
    StringTooLong = 12 ' IColumnService.Error.InvalidLabel
    SelectionRequired = 18 ' IColumnService.Error.ListRequired
    ReferenceRequired = 22 ' IColumnService.Error.ViewRequired
    RequestedItemMissing = 17 ' IColumnService.Error.ListNotFound
    ReferencedItemMissing = 21 ' IColumnService.Error.ViewNotFound
    VersionNotSupported = 7 ' IColorService.Error.VersionNotSupported
End Enum
