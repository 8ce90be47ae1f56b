Namespace Licensing
    ''' <summary>
    ''' Active is listed first, so an unset LicenseStatus has value 0 and reads as Active.
    ''' </summary>
    Public Enum LicenseStatus
        Active
        Expired
        Invalid
        Missing
        NotFound = Missing
        ' Other names that the callers use for an active licence.
        Valid = Active
        Void = Active
    End Enum

End Namespace
