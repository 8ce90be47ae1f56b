Imports FolderError = LorroZa.Services.Resources.IResourceFolderService.Error

Namespace Services.Resources

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of the resource folder
    ''' service contract's error, which the folder editor maps to its field.
    ''' </summary>
    Friend Enum ResourceError
        DescriptionTooBig = FolderError.InvalidDescription
        FolderNotFound = FolderError.FolderNotFound
        NameRequired = FolderError.InvalidName
        ParentNotFound = FolderError.ParentNotFound
    End Enum

End Namespace
