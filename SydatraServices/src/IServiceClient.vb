''' <summary>
''' A client of a server service, with the handler that decides which exceptions become error responses.
''' </summary>
Public Interface IServiceClient

    Property ExceptionHandler As Func(Of Exception, Boolean)

End Interface
