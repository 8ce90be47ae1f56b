Namespace Services.Reports

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ReportErrorCode
        InvalidDescription
        InvalidName
    End Enum

End Namespace
