Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the sync service answers (ServiceException.Code): those of its contract,
    ''' ISyncService.Error, which the client maps to the settings' fields and to a delete's confirmation.
    ''' </summary>
    Friend Enum SecurityError
        DomainInUse = LorroZa.Services.Security.ISyncService.Error.SettingsInUse
        DomainName = LorroZa.Services.Security.ISyncService.Error.InvalidDomainName
        GroupDescription = LorroZa.Services.Security.ISyncService.Error.InvalidGroupDescription
        GroupFilter = LorroZa.Services.Security.ISyncService.Error.InvalidGroupFilter
        GroupMember = LorroZa.Services.Security.ISyncService.Error.InvalidGroupMember
        SyncHostName = LorroZa.Services.Security.ISyncService.Error.InvalidHostName
        SyncUsername = LorroZa.Services.Security.ISyncService.Error.InvalidUsername
        UserAccount = LorroZa.Services.Security.ISyncService.Error.InvalidUserAccount
        UserDepartment = LorroZa.Services.Security.ISyncService.Error.InvalidUserDepartment
        UserDescription = LorroZa.Services.Security.ISyncService.Error.InvalidUserDescription
        UserEmail = LorroZa.Services.Security.ISyncService.Error.InvalidUserEmail
        UserFilter = LorroZa.Services.Security.ISyncService.Error.InvalidUserFilter
        UserFirstName = LorroZa.Services.Security.ISyncService.Error.InvalidUserFirstName
        UserLastName = LorroZa.Services.Security.ISyncService.Error.InvalidUserLastName
        UserTitle = LorroZa.Services.Security.ISyncService.Error.InvalidUserTitle
    End Enum

End Namespace
