Imports LicensingError = LorroZa.Services.Licensing.ILicensingService.Error
Imports ThemeError = LorroZa.Services.Themes.IThemeService.Error

Namespace Services

    ''' <summary>
    ''' The codes of the errors that the services answer (ServiceException.Code): each the code of the contract's error
    ''' that its callers read (the licensing and theme services' Error, which the licensing settings editor maps to its
    ''' fields).
    ''' </summary>
    Friend Enum ServiceErrorCode
        CannotDeleteDefault = ThemeError.ThemeNotDeletable
        CannotModifyDefaultState = ThemeError.ThemeCannotBeDisabled
        CreateFailed = ThemeError.ThemeAlreadyExists
        InvalidLicensingInterval = LicensingError.InvalidInterval
        InvalidLicensingKey = LicensingError.InvalidLicenseKey
        InvalidLicensingNotifyInterval = LicensingError.InvalidNotifyInterval
        InvalidLicensingServer = LicensingError.InvalidServerURL
        InvalidThemeImport = ThemeError.InvalidExtension
        LicenseDataNotFound = LicensingError.LicenseNotFound
        LicenseKeyNotApplied = LicensingError.MissingClientID
        LicensingEventNoInstanceID = LicensingError.MissingInstanceID
        LicensingEventNotFound = LicensingError.EventNotFound
        ReserveLicenses = LicensingError.EnvironmentReleased
        ThemeImportConflict = ThemeError.ThemeAlreadyExists
        ThemeNotFound = ThemeError.ThemeNotFound
        UserNotFound = LicensingError.InvalidNotifyOnError
    End Enum

End Namespace
