Namespace Services.DataLoader

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum AppFunctions
        DataLoader
    End Enum

End Namespace
