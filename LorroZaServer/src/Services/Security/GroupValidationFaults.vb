Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): the user service answers a
    ''' membership it refuses as its contract's OperationNotAllowed, which the user editor maps.
    ''' </summary>
    Friend Enum GroupValidationFaults
        GroupOperationNotAllowed = LorroZa.Services.Security.IUserService.Error.OperationNotAllowed
    End Enum

End Namespace
