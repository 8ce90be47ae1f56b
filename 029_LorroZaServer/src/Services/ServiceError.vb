Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceError
        AccessDenied
        Application
        Argument
        BadRuleCode
        Configuration
        DecisionNoLongerValid
        DecisionNotFound
        Deleted
        DescriptionTooLong
        DoesNotExist
        EntityNotFound
        EntityTypeNotFound
        ExpressionNotFound
        FolderNotFound
        HashInvalid
        IllegalName
        InActive
        InvalidCustomID
        InvalidDescription
        InvalidExpression
        InvalidFileType
        InvalidIcon
        InvalidIntegerID
        InvalidName
        InvalidScriptID
        NameRequired
        NameTooLong
        NotAssignedToProcess
        NotAuthorized
        NotFound
        ParentNotFound
        Pending
        ProcessNotFound
        ProcessStatusNotFound
        RecycleBin
        RefExists
        RegistrationApprovalCodeNotFound
        RegistrationEmailInvalid
        RegistrationEmailInvalidDomain
        RegistrationEmailNotUnique
        RegistrationEmailRequired
        RegistrationEmailTooLong
        RegistrationFirstNameTooLong
        RegistrationLastNameTooLong
        RegistrationNameNotUnique
        RegistrationNameRequired
        RegistrationNameTooLong
        RegistrationPasswordNotAllowed
        RegistrationPasswordRequired
        RegistrationVerificationCodeExpired
        RegistrationVerificationCodeNotFound
        RelatedNotFound
        ResourceFieldTooLong
        ResourceFileNotFound
        ResourceFolderNotFound
        ResourceNameInvalid
        ResourcePathRequired
        RuleExecutionError
        ScriptContentError
        ScriptDescriptionTooLong
        ScriptExecutionError
        ScriptNameInvalid
        ScriptNameNotUnique
        ScriptNameRequired
        ScriptNameTooLong
        StageNotFound
        StatusNotFound
        UnableToDelete
        Validation
    End Enum

End Namespace
