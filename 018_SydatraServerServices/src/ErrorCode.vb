''' <summary>
''' Codes of the errors that a service answers for a request's values (ServiceException.Code).
''' </summary>
Public Enum ErrorCode
    InvalidParameter
    InvalidParameterFormat
    InvalidCharacters
    InvalidProperty
    ParameterRequired
    ParameterTooLong
    StringTooLong
    SelectionRequired
    ReferenceRequired
    RequestedItemMissing
    ReferencedItemMissing
    VersionNotSupported
End Enum
