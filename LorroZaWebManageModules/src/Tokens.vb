Imports LorroZa.Services.Resources
Imports LorroZa.Services.Rules

''' <summary>
''' The service error codes that the resource and rule script tag features map onto their fields
''' (MapErrorCodes), named as the features name them.
''' </summary>
Public NotInheritable Class Tokens

    Public Enum ErrorCodes
        NameReserved = IResourceFileService.Error.InvalidName
        DescriptionTooLong = IResourceFileService.Error.InvalidDescription
        FolderNameInvalid = IResourceFolderService.Error.InvalidName
        NameAlreadyInUse = IRuleScriptTagService.Error.InvalidName
        InvalidColor = IRuleScriptTagService.Error.InvalidColor
    End Enum

End Class
