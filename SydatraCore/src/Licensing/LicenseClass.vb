Namespace Licensing

    ''' <summary>
    ''' The order in which a <see cref="ComplianceValidator"/> runs, by the kind of licence it checks.
    ''' </summary>
    Public Enum LicenseClass
        Core = 0
    End Enum

End Namespace
