Imports DecisionError = LorroZa.Services.Processes.IProcessDecisionService.Error
Imports ExpressionError = LorroZa.Services.Expressions.IExpressionService.Error
Imports ResourceFileError = LorroZa.Services.Resources.IResourceFileService.Error
Imports RuleError = LorroZa.Services.Rules.IRuleService.Error

Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code). A refusal that an editor maps to
    ''' its field answers the code of its contract's error (the process decision, expression, resource file and rule
    ''' services' Error); the member after each keeps the code it had, as do the others.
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
        DescriptionTooLong = DecisionError.InvalidDescription
        DoesNotExist = 9
        EntityNotFound
        EntityTypeNotFound
        ExpressionNotFound
        FolderNotFound
        HashInvalid
        IllegalName = RuleError.CategoryInvalid
        InActive = 16
        InvalidCustomID = DecisionError.InvalidCustomID
        InvalidDescription = ExpressionError.InvalidDescription
        InvalidExpression = ExpressionError.InvalidExpression
        InvalidFileType = 20
        InvalidIcon
        InvalidIntegerID
        InvalidName = ExpressionError.InvalidName
        InvalidScriptID = 24
        NameRequired = DecisionError.InvalidName
        NameTooLong = 26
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
        ResourceFieldTooLong = ResourceFileError.InvalidDescription
        ResourceFileNotFound = 53
        ResourceFolderNotFound
        ResourceNameInvalid = ResourceFileError.InvalidName
        ResourcePathRequired = 56
        RuleExecutionError
        ScriptContentError
        ScriptDescriptionTooLong
        ScriptExecutionError
        ScriptNameInvalid = RuleError.NameInvalid
        ScriptNameNotUnique = RuleError.NameNotUnique
        ScriptNameRequired = 63
        ScriptNameTooLong
        StageNotFound
        StatusNotFound
        UnableToDelete
        Validation
    End Enum

End Namespace
