''' <summary>
''' The error codes of the explorer service (LorroZa.Services.Explorer.IExplorerService.Error) as
''' the client reads them.
''' </summary>
Public Enum ExplorerDtoError
    NotFound = 0
    Unathorized = 1
    Inactive = 2
    RecycleBin = 3
End Enum
