Namespace Services.Security

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum SecurityError
        DomainInUse
        DomainName
        GroupDescription
        GroupFilter
        GroupMember
        SyncHostName
        SyncUsername
        UserAccount
        UserDepartment
        UserDescription
        UserEmail
        UserFilter
        UserFirstName
        UserLastName
        UserTitle
    End Enum

End Namespace
