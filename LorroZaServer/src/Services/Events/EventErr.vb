Namespace Services.Events

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum EventErr
        NotFound
    End Enum

End Namespace
