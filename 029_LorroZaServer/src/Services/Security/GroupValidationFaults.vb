Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum GroupValidationFaults
        GroupOperationNotAllowed
    End Enum

End Namespace
