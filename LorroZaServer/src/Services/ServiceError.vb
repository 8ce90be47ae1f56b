Imports DecisionError = LorroZa.Services.Processes.IProcessDecisionService.Error
Imports ExpressionError = LorroZa.Services.Expressions.IExpressionService.Error
Imports RegistrationError = LorroZa.Services.Security.IRegistrationService.Error
Imports ResourceFileError = LorroZa.Services.Resources.IResourceFileService.Error
Imports RuleError = LorroZa.Services.Rules.IRuleService.Error

Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code). A refusal that an editor maps to
    ''' its field answers the code of its contract's error (the process decision, expression, resource file and rule
    ''' services' Error), as does a refused registration, whose message the account pages show (IRegistrationService.Error);
    ''' the member after each keeps the code it had, as do the others.
    ''' </summary>
    Friend Enum ServiceError
        ''' <summary>
        ''' Members without an initializer count up by one from the member before, starting at 0, so
        ''' AccessDenied is 0 and Deleted is 7.
        ''' </summary>
        AccessDenied
        Application
        Argument
        BadRuleCode
        Configuration
        DecisionNoLongerValid
        DecisionNotFound
        Deleted
        DescriptionTooLong = DecisionError.InvalidDescription
        ''' <summary>
        ''' Pinned after the contract-mapped member so this run keeps its codes whatever the
        ''' contract's value is: DoesNotExist 9, EntityNotFound 10, through HashInvalid 14.
        ''' </summary>
        DoesNotExist = 9
        EntityNotFound
        EntityTypeNotFound
        ExpressionNotFound
        FolderNotFound
        HashInvalid
        IllegalName = RuleError.CategoryInvalid
        ''' <summary>
        ''' Pinned to 16 so it does not become RuleError.CategoryInvalid's value plus one.
        ''' </summary>
        InActive = 16
        InvalidCustomID = DecisionError.InvalidCustomID
        InvalidDescription = ExpressionError.InvalidDescription
        InvalidExpression = ExpressionError.InvalidExpression
        ''' <summary>
        ''' Restarts the count at 20, giving InvalidIcon 21 and InvalidIntegerID 22.
        ''' </summary>
        InvalidFileType = 20
        InvalidIcon
        InvalidIntegerID
        InvalidName = ExpressionError.InvalidName
        InvalidScriptID = 24
        NameRequired = DecisionError.InvalidName
        ''' <summary>
        ''' Starts the run that goes from NotAssignedToProcess 27 through RefExists 35.
        ''' </summary>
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
        ''' <summary>
        ''' All fifteen registration members take their contract's codes, so their order here
        ''' changes nothing; RelatedNotFound is pinned to 51 after them.
        ''' </summary>
        RegistrationApprovalCodeNotFound = RegistrationError.ApprovalCodeNotFound
        RegistrationEmailInvalid = RegistrationError.EmailInvalid
        RegistrationEmailInvalidDomain = RegistrationError.EmailDomainNotAllowed
        RegistrationEmailNotUnique = RegistrationError.EmailNotUnique
        RegistrationEmailRequired = RegistrationError.EmailRequired
        RegistrationEmailTooLong = RegistrationError.EmailTooLong
        RegistrationFirstNameTooLong = RegistrationError.FirstNameTooLong
        RegistrationLastNameTooLong = RegistrationError.LastNameTooLong
        RegistrationNameNotUnique = RegistrationError.NameNotUnique
        RegistrationNameRequired = RegistrationError.NameRequired
        RegistrationNameTooLong = RegistrationError.NameTooLong
        RegistrationPasswordNotAllowed = RegistrationError.PasswordIsWeak
        RegistrationPasswordRequired = RegistrationError.PasswordRequired
        RegistrationVerificationCodeExpired = RegistrationError.VerificationCodeExpired
        RegistrationVerificationCodeNotFound = RegistrationError.VerificationCodeNotFound
        RelatedNotFound = 51
        ResourceFieldTooLong = ResourceFileError.InvalidDescription
        ''' <summary>
        ''' ResourceFolderNotFound counts on from here as 54.
        ''' </summary>
        ResourceFileNotFound = 53
        ResourceFolderNotFound
        ResourceNameInvalid = ResourceFileError.InvalidName
        ''' <summary>
        ''' Starts the run that goes from RuleExecutionError 57 through ScriptExecutionError 60.
        ''' </summary>
        ResourcePathRequired = 56
        RuleExecutionError
        ScriptContentError
        ScriptDescriptionTooLong
        ScriptExecutionError
        ScriptNameInvalid = RuleError.NameInvalid
        ScriptNameNotUnique = RuleError.NameNotUnique
        ''' <summary>
        ''' Starts the run that goes from ScriptNameTooLong 64 through Validation 68.
        ''' </summary>
        ScriptNameRequired = 63
        ScriptNameTooLong
        StageNotFound
        StatusNotFound
        UnableToDelete
        ''' <summary>
        ''' Inserting an unnumbered member inside a run shifts every later code in that run,
        ''' changing what callers receive; appending after Validation gives 69.
        ''' </summary>
        Validation
    End Enum

End Namespace
