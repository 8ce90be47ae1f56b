' Reads the authentication mode and registration mode from application settings, passing Windows
' and Disabled as the defaults. The Is properties reread the setting on every access. The Check
' methods throw InvalidOperationException unless the required mode is configured, for callers that
' must run only under that mode.
Imports LorroZa.Core
Imports LorroZa.Services.Security


Namespace Services.Security
	Friend NotInheritable Class SecuritySettings
		Friend Shared Function GetAuthMode() As AuthenticationMode
			Return AppSetting.GetEnumValue(Of AuthenticationMode)("security.authentication.mode", AuthenticationMode.Windows)
		End Function

		Friend Shared Function GetRegistrationMode() As RegistrationMode
			Return AppSetting.GetEnumValue(Of RegistrationMode)("security.registration.mode", RegistrationMode.Disabled)
		End Function


		Friend Shared ReadOnly Property IsWindowsAuth() As Boolean
			Get
				Return (GetAuthMode() = AuthenticationMode.Windows)
			End Get
		End Property

		Friend Shared ReadOnly Property IsLocalAuth() As Boolean
			Get
				Return (GetAuthMode() = AuthenticationMode.Local)
			End Get
		End Property

		Friend Shared ReadOnly Property IsAzureAuth() As Boolean
			Get
				Return (GetAuthMode() = AuthenticationMode.Azure)
			End Get
		End Property

		Friend Shared Sub CheckWindowsAuth()
			If Not IsWindowsAuth Then
				Throw New InvalidOperationException("Windows Authentication is required.")
			End If
		End Sub

		Friend Shared Sub CheckLocalAuth()
			If Not IsLocalAuth Then
				Throw New InvalidOperationException("Local Authentication is required.")
			End If
		End Sub
	End Class
End Namespace
