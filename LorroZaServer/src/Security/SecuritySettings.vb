' Gives a read-only view of the security settings held in system settings. Each Is...Auth property
' calls GetAuthMode on every read, and this class stores nothing, so the current setting is
' consulted on each check. The Check methods turn a mode mismatch into an
' InvalidOperationException, which guards operations that apply under only one mode.
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Security

Namespace Security

    ''' <summary>
    ''' Provides access to the security settings.
    ''' </summary>
    Friend NotInheritable Class SecuritySettings

        Friend Shared ReadOnly Property IsAzureAuth As Boolean
            Get
                Return GetAuthMode() = AuthenticationMode.AzureAD
            End Get
        End Property

        Friend Shared ReadOnly Property IsLocalAuth As Boolean
            Get
                Return GetAuthMode() = AuthenticationMode.Local
            End Get
        End Property

        Friend Shared ReadOnly Property IsWindowsAuth As Boolean
            Get
                Return GetAuthMode() = AuthenticationMode.Windows
            End Get
        End Property

        ''' <summary>
        ''' Throws for every mode other than Local, including AzureAD and Windows.
        ''' </summary>
        Friend Shared Sub CheckLocalAuth()
            If Not IsLocalAuth Then Throw New InvalidOperationException("Local Authentication is required.")
        End Sub

        ''' <summary>
        ''' Throws for every mode other than Windows.
        ''' </summary>
        Friend Shared Sub CheckWindowsAuth()
            If Not IsWindowsAuth Then Throw New InvalidOperationException("Windows Authentication is required.")
        End Sub

        ''' <summary>
        ''' Gets the configured authentication mode.
        ''' </summary>
        Friend Shared Function GetAuthMode() As AuthenticationMode
            Return SystemSetting.GetAuthMode()
        End Function

        ''' <summary>
        ''' Gets the configured registration mode.
        ''' </summary>
        Friend Shared Function GetRegistrationMode() As RegistrationMode
            ' Reads key "security.registration.mode", passing RegistrationMode.Disabled as the
            ' default.
            Return SystemSetting.GetEnumValue("security.registration.mode", RegistrationMode.Disabled)
        End Function

    End Class

End Namespace
