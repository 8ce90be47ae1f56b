Imports System.Web.Mvc
Imports LorroZa.Core
Imports LorroZa.Services.Security
Imports LorroZa.Services.Licensing
Imports Sydatra.Client.Environment

Namespace Filters

''' ----------------------------------------------------------------------------
''' <summary>
'''   Automatically detemines if the current user session has enough information
'''   to proceed. If the user is wrong or cannot be determined and
'''   self-registration is disabled then an AccountNotFoundException is thrown.
''' </summary>
''' ----------------------------------------------------------------------------
Public Class AuthorizeUser
    Inherits ActionFilterAttribute
    Implements IAuthorizationFilter

    Dim _licenseService As ILicenseService = New LicenseServiceClient()

    Sub New()
        MyBase.New()

        ' Set order to 10 to allow the sessionn to 
        ' materialize before we check user state
        Order = 10
    End Sub

    ''' <summary>
    ''' Only the first failing check throws, in this order: registration, existence, license,
    ''' approval, disabled, locked, verified.
    ''' </summary>
    Sub OnAuthorization(context As AuthorizationContext) Implements IAuthorizationFilter.OnAuthorization

        Dim currentUser As User = ClientEnvironment.User
        Dim isAuthenticationRequired As Boolean = Sydatra.Client.Environment.ClientEnvironment.AuthenticationMode = Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.Authenticated
        Dim isUserNotFound As Boolean = currentUser Is Nothing AndAlso isAuthenticationRequired
        ' Not registered is a narrower case of not found, so it is tested first. Swapping the
        ' order would mean AccountRegistrationDisabledException is never thrown.
        Dim isUserNotRegistered As Boolean = currentUser Is Nothing AndAlso isAuthenticationRequired AndAlso ClientEnvironment.RegistrationMode = RegistrationMode.Disabled
        Dim isUserNotLicensed As Boolean = currentUser IsNot Nothing AndAlso currentUser.LicenseType = UserLicenseType.Unlicensed

		If isUserNotRegistered Then
			Throw New AccountRegistrationDisabledException()
		ElseIf isUserNotFound Then
			Throw New AccountNotFoundException()
		ElseIf isUserNotLicensed Then
			Throw New AccountNotLicensedException()
		ElseIf Not currentUser.IsApproved Then
			Throw New AccountNotApprovedException()
		ElseIf currentUser.IsDisabled Then
			Throw New AccountDisabledException()
		ElseIf currentUser.IsLocked Then
			Throw New AccountLockedException()
		ElseIf Not currentUser.IsVerified Then
			Throw New AccountUnverifiedException()
		End If

	End Sub

End Class
End Namespace
