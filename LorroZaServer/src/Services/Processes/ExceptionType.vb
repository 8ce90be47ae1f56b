Namespace Services.Processes

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ExceptionType
        DataTruncation
        InvalidData
        ObjectNotFound
        ReferentialIntegrity
        RequiredDataMissing
    End Enum

End Namespace
