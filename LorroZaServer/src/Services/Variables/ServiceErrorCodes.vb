Imports VariableError = LorroZa.Services.Variables.IVariableService.Error

Namespace Services.Variables

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of the variable service
    ''' contract's error, which the system variable editor maps to its fields.
    ''' </summary>
    Friend Enum ServiceErrorCodes
        EntityNotFound = VariableError.VariableNotFound
        InvalidDescription = VariableError.InvalidDescription
        InvalidInput = VariableError.InvalidName
        InvalidValue = VariableError.InvalidValue
        ServerException = VariableError.ScriptCompileFailed
    End Enum

End Namespace
