Namespace Services.Resources

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ResourceError
        DescriptionTooBig
        FolderNotFound
        NameRequired
        ParentNotFound
    End Enum

End Namespace
