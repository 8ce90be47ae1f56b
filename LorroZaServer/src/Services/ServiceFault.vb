Imports ColorError = LorroZa.Services.Themes.IColorService.Error
Imports TagError = LorroZa.Services.Tags.ITagService.Error

Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of
    ''' the contract's error that its callers read (the tag and colour services' Error, a tag in use
    ''' asking for confirmation as TagInUse).
    ''' </summary>
    Friend Enum ServiceFault
        ActionBlocked = ColorError.WorkDirectoryNotSet
        BadRequest = TagError.InvalidName
        Conflict = TagError.TagInUse
        FileVersionNotSupported = ColorError.VersionNotSupported
        InvalidData = TagError.InvalidDescription
        InvalidFile = ColorError.InvalidColorsFile
        NotFound = TagError.TagNotFound
    End Enum

End Namespace
