''' <summary>
''' Codes kept in FileRepositoryException.Code to tell repository failures apart.
''' </summary>
Public Enum FileRepositoryError
    Unknown

    FilesPerFolderInvalid
    RootPathNotConfigured
    RootPathNotFound
    RootPathNotWritable

    ExtensionMismatch
End Enum
