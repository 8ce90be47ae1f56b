Namespace Services.Queries

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum SvcErr
        QueryAutoValueNotFound
        QueryAutoValueNotSupported
        QueryColumnNotFound
        QueryFunctionNotFound
        QueryFunctionNotSupported
        QueryTemplateNotFound
    End Enum

End Namespace
