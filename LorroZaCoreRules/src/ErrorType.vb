''' <summary>
''' Codes of the errors that the user services answer (ServiceException.Code). Duplicate and NotUnique
''' take codes that the user form maps to its name (12, 2) and e-mail (5, 6, 7) fields, as AccessDenied
''' (a rename of one's own account) takes the user contract's RenameNotAllowed, on the name's field.
''' </summary>
Public Enum ErrorType
    NotFound = 1
    Duplicate = 2
    AccessDenied = LorroZa.Services.Security.IUserService.Error.RenameNotAllowed
    NotUnique = 5
End Enum
