Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ModelError
        NotFound
    End Enum

End Namespace
