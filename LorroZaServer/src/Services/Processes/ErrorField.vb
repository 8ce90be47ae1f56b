Namespace Services.Processes

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ErrorField
        CustomID
        Description
        ID
        Icon
        Name
        ParentID
    End Enum

End Namespace
