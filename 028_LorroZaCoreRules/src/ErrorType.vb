''' <summary>
''' Codes of the errors that the user services answer (ServiceException.Code). Duplicate and NotUnique
''' take codes that the user form maps to its name (12, 2) and e-mail (5, 6, 7) fields.
''' </summary>
Public Enum ErrorType
    NotFound = 1
    Duplicate = 2
    AccessDenied = 3
    NotUnique = 5
End Enum
