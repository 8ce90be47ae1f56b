Namespace Services.DataLoader

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum CoreDirectorCodes
        DATA_LOADER_DELETE_NOT_ALLOWED
        DATA_LOADER_INVALID_EXTENSION
        DATA_LOADER_JOB_NOT_FOUND
        DATA_LOADER_NAME_REQUIRED
        DATA_LOADER_NAME_TOO_LONG
        WORK_DIRECTORY_NOT_FOUND
    End Enum

End Namespace
