Namespace Services.Explorer

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ExplorerErr
        CannotLocateEntity
        EntityDeleted
        EntityInActive
        NotAccessible
    End Enum

End Namespace
