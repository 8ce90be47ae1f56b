Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' The directory sync service's error codes (ISyncService.Error) under the names that
    ''' ActiveDirectoryFeature maps onto its fields (MapErrorCodes).
    ''' </summary>
    Public Enum StatusCodes
        ''' <summary>
        ''' Each member takes its number from the matching ISyncService.Error value, so a service
        ''' error converts here with a plain cast. The AD_ prefix and Required suffix stand in for
        ''' the service's Invalid prefix.
        ''' </summary>
        AD_DomainRequired = ISyncService.Error.InvalidDomainName
        AD_HostRequired = ISyncService.Error.InvalidHostName
        AD_UsernameRequired = ISyncService.Error.InvalidUsername
        AD_GroupFilterRequired = ISyncService.Error.InvalidGroupFilter
        AD_GroupMemberRequired = ISyncService.Error.InvalidGroupMember
        AD_GroupDescriptionRequired = ISyncService.Error.InvalidGroupDescription
        AD_UserFilterRequired = ISyncService.Error.InvalidUserFilter
        AD_UserAccountRequired = ISyncService.Error.InvalidUserAccount
        AD_UserEmailRequired = ISyncService.Error.InvalidUserEmail
        AD_UserDescriptionRequired = ISyncService.Error.InvalidUserDescription
        AD_UserFirstNameRequired = ISyncService.Error.InvalidUserFirstName
        AD_UserLastNameRequired = ISyncService.Error.InvalidUserLastName
        ''' <summary>
        ''' ActiveDirectoryArbiter copies no title or department setting, so this code and the next
        ''' match no field that it edits.
        ''' </summary>
        AD_UserTitleRequired = ISyncService.Error.InvalidUserTitle
        AD_UserDepartmentRequired = ISyncService.Error.InvalidUserDepartment
    End Enum

End Namespace
