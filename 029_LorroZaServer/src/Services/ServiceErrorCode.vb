Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code).
    ''' </summary>
    Friend Enum ServiceErrorCode
        CannotDeleteDefault
        CannotModifyDefaultState
        CreateFailed
        InvalidLicensingInterval
        InvalidLicensingKey
        InvalidLicensingNotifyInterval
        InvalidLicensingServer
        InvalidThemeImport
        LicenseDataNotFound
        LicenseKeyNotApplied
        LicensingEventNoInstanceID
        LicensingEventNotFound
        ReserveLicenses
        ThemeImportConflict
        ThemeNotFound
        UserNotFound
    End Enum

End Namespace
