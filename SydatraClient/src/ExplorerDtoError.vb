''' <summary>
''' The error codes of the explorer service (LorroZa.Services.Explorer.IExplorerService.Error) as
''' the client reads them, in the order of the server's codes (ExplorerErr: CannotLocateEntity,
''' EntityDeleted, EntityInActive, NotAccessible).
''' </summary>
Public Enum ExplorerDtoError
    NotFound = 0
    RecycleBin = 1
    Inactive = 2
    Unathorized = 3
End Enum
