Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceErrors
        ArgumentError
        DocumentTypeNotAllowed
        DocumentTypeNotFound
        FolderNotFound
        InvalidFileName
        NotFound
        ObjectNotFound
        SecurityException
    End Enum

End Namespace
