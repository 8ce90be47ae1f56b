Imports System.Web.Mvc
Imports System.Web.Security
Imports LorroZa.Client.Shared.Authentication

Imports LorroZa.Services.Security
Imports LorroZa.Web
Imports LorroZa.Web.Resources
Imports LorroZa.Web.Shared.Modules.Authentication

''' <summary>
''' AllowAnonymous on the class lets the account actions run for users who are not signed in, which
''' login, registration, verification and password reset need.
''' </summary>
<AllowAnonymous()> _
Public Class AccountController : Inherits SharedAreaController

    ''' <summary>
    ''' One registration service client per controller instance serves every registration,
    ''' verification and approval call. RegistrationDisabled and RegistrationRequiresApproval each
    ''' make their own call to it.
    ''' </summary>
    Private _registrationService As IRegistrationService = New RegistrationServiceClient()
    ''' <summary>
    ''' One password service client per controller instance, used for reset requests, reset-code
    ''' checks, resets and password changes.
    ''' </summary>
    Private _passwordService As IPasswordService = New PasswordServiceClient()

    ''' <summary>
    ''' True only when the client environment's authentication mode equals Forms; any other mode
    ''' yields False.
    ''' </summary>
    Private ReadOnly Property IsLocalAuth() As Boolean
        Get
            Return Global.Sydatra.Client.Environment.ClientEnvironment.AuthenticationMode = Global.Sydatra.Client.Environment.ClientEnvironment.AuthenticationModes.Forms
        End Get
    End Property

#Region " LogIn "

    <HttpGet()> _
    Function LogIn() As ActionResult
        ' Starts the login form from an empty LoginModel.
        Return Me.View(New LoginModel())
    End Function

    <HttpPost()> _
    Function LogIn(ByVal model As LoginModel, Optional ByVal returnUrl As String = Nothing) As ActionResult
        ' The default result redisplays the form with the posted model, so an invalid ModelState
        ' falls through with its validation messages. The view name is given explicitly because
        ' PasswordChange calls this method directly, and MVC would otherwise pick the view named
        ' after the current action.
        Dim result As ActionResult = Me.View("LogIn", model)
        If ModelState.IsValid Then
            Dim credentials As AuthenticatorCredentials = New AuthenticatorCredentials() With {.UserName = model.UserName, .Password = model.Password}
            ' Authenticator.Current performs the credential check; the LoginResult carries Success
            ' and, on failure, an Error whose Code decides the next step.
            Dim loginResult As LoginResult = Authenticator.Current.Login(credentials)
            If loginResult.Success Then
                ' Only a non-blank, local return URL is followed. An absolute URL to another host,
                ' or an empty or whitespace value, falls back to RedirectHome.
                If Not String.IsNullOrWhiteSpace(returnUrl) AndAlso Me.Url.IsLocalUrl(returnUrl) Then
                    result = Me.Redirect(returnUrl)
                Else
                    result = Me.RedirectHome
                End If
            Else
                ' GetLoginErrorResult chooses between redirecting to PasswordChange for an expired
                ' password and redisplaying this form with the error.
                result = Me.GetLoginErrorResult(model, loginResult.Error)
            End If
        End If
        Return result
    End Function

    <HttpPost()> _
    Function Relogin(userName As String, password As String) As ActionResult
        Dim credentials As AuthenticatorCredentials = New AuthenticatorCredentials() With {.UserName = userName, .Password = password}
        Dim loginResult As LoginResult = Authenticator.Current.Login(credentials)
        Dim data As Object = Nothing
        If (loginResult.Success) Then
            ' A null error tells the caller that the login succeeded; on failure the error field
            ' holds the login error's message text.
            data = New With {
                .error = Nothing
            }
        Else
            data = New With {
                .error = loginResult.Error.Message
            }
        End If
        Return Me.JsonNet(data)
    End Function

    <HttpGet()> _
    <Authorize()>
    Public Function LogOut() As ActionResult
        ' Ends the session through the same Authenticator that LogIn uses, then sends the browser
        ' to the Login GET action.
        LorroZa.Client.Shared.Authentication.Authenticator.Current.Logout()
        Return Me.RedirectToAction("Login")
    End Function

#End Region

#Region " Registration "

    <HttpGet()> _
    Function Register() As ActionResult
        Dim result As Global.System.Web.Mvc.ActionResult = Nothing
        ' When the registration mode is Disabled, the message screen replaces the form, so no
        ' RegisterModel is ever shown.
        If Me.RegistrationDisabled() Then
            result = Me.GetMessageResult("Registration Disabled", MessageScreen.ACCOUNT_REGISTRATION_DISABLED_TEXT)
        Else
            result = Me.View(New RegisterModel())
        End If
        Return result
    End Function

    <HttpPost()> _
    Function Register(ByVal model As RegisterModel) As Global.System.Web.Mvc.ActionResult
        ' The default result redisplays the posted form. It stays in place when validation fails
        ' or when the service reports an error, which is then added to ModelState.
        Dim result As Global.System.Web.Mvc.ActionResult = Me.View(model)
        If (Me.ModelState.IsValid) Then
            ' The view model's EmailAddress and UserName map to the DTO's Email and Username.
            Dim response As Sydatra.Services.ServiceResponse = Me._registrationService.RegisterUser(New RegisterDTO() With { _
                .Email = model.EmailAddress, _
                .Password = model.Password, _
                .Username = model.UserName _
            })
            If (Not response.HasError) Then
                ' After a successful registration, the mode is fetched again in a separate service
                ' call to choose between the approval-required and the no-approval success text.
                If (Me.RegistrationRequiresApproval()) Then
                    result = Me.GetMessageResult("Registration Successful", LorroZa_Services_Security.IRegistrationService_Success_ApprovalRequired)
                Else
                    result = Me.GetMessageResult("Registration Successful", LorroZa_Services_Security.IRegistrationService_Success_ApprovalNotRequired)
                End If
            Else
                ' The error text is resolved for IRegistrationService from the error code and the
                ' service message, then shown as a form-level error.
                Me.AddModelStateError(Of IRegistrationService)(response.Error)
            End If
        End If
        Return result
    End Function

    <HttpGet()> _
    Function Verification(id As String) As ActionResult
        ' The id from the route goes straight to VerifyEmailAddress. Success and failure both end
        ' on the Message view, never on a form.
        Dim response As Sydatra.Services.ServiceResponse = Me._registrationService.VerifyEmailAddress(id)
        Dim result As Global.System.Web.Mvc.ActionResult = Nothing
        If (Not response.HasError) Then
            result = Me.GetMessageResult("Verification Successful", LorroZa_Services_Security.IRegistrationService_Success_EmailVerification)
        Else
            ' The failure text is looked up for IRegistrationService by the error code, with the
            ' service's own message passed along.
            result = Me.GetMessageResult(Of IRegistrationService)(response.Error, "Verification Failed", response.Error.Message)
        End If
        Return result
    End Function

    <HttpGet()> _
    Function VerificationResend()
        ' Shows a blank form for asking for another verification message.
        Return Me.View(New EmailVerificationResendModel)
    End Function

    <HttpPost()> _
    Function VerificationResend(model As EmailVerificationResendModel)
        Dim result As Global.System.Web.Mvc.ActionResult = Nothing
        If (Not Me.ModelState.IsValid) Then
            result = Me.View(model)
        Else
            Dim response As Sydatra.Services.ServiceResponse = Me._registrationService.ResendVerification(model.EmailAddress)
            If (Not response.HasError) Then
                result = Me.GetMessageResult("Verification Resent", LorroZa_Services_Security.IRegistrationService_Success_ResendVerification)
            Else
                ' Unlike Register, a failure here goes to the message screen with the service's
                ' raw message passed through FormatMessage, not into ModelState.
                result = Me.GetMessageResult("Resend Verification Failed", response.Error.Message)
            End If
        End If
        Return result
    End Function

#End Region

#Region " Password Management "

    <HttpGet()> _
    Function PasswordResetRequest() As ActionResult
        ' Shows a blank form that collects the email address for a reset request.
        Return Me.View(New PasswordResetRequestModel)
    End Function

    <HttpPost()> _
    Function PasswordResetRequest(ByVal model As PasswordResetRequestModel) As ActionResult
        Dim result As Global.System.Web.Mvc.ActionResult = Nothing
        If (Not Me.ModelState.IsValid) Then
            result = Me.View(model)
        Else
            ' Only the email address is sent; the outcome is always shown on the Message view.
            Dim response As Sydatra.Services.ServiceResponse = Me._passwordService.RequestPasswordReset(model.EmailAddress)
            If Not response.HasError Then
                result = Me.GetMessageResult("Password Reset", LorroZa_Services_Security.IPasswordService_Success_ResetPasswordRequest)
            Else
                result = Me.GetMessageResult("Password Reset Failed", response.Error.Message)
            End If
        End If
        Return result
    End Function

    <HttpGet()> _
    Function PasswordReset(id As String) As Global.System.Web.Mvc.ActionResult
        Dim result As Global.System.Web.Mvc.ActionResult = Nothing
        ' The reset code is checked before the form is shown, so an unknown or rejected code never
        ' reaches the form. The code is kept in the model so that the POST can send it back to
        ' ResetPassword.
        Dim response As Sydatra.Services.ServiceResponse = Me._passwordService.ValidatePasswordResetCode(id)
        If Not response.HasError Then
            Dim model As PasswordResetModel = New PasswordResetModel() With {
                .Code = id,
                .Description = ResourceMessage.FormatMessage(LorroZa.Web.Resources.LorroZa_Services_Security.IPasswordService_Description_ResetPasswordRequest)}
            result = Me.View(model)
        Else
            ' Nothing is passed as the text, so the message comes only from the resource lookup by
            ' error code.
            result = Me.GetMessageResult(Of IPasswordService)(response.Error, "Password Reset Failed", Nothing)
        End If
        Return result
    End Function

    <HttpPost()> _
    Function PasswordReset(ByVal model As PasswordResetModel) As ActionResult
        Dim result As Global.System.Web.Mvc.ActionResult = Me.View(model)
        If (Me.ModelState.IsValid) Then
            ' The code comes back from the posted model, so the view has to round-trip it, for
            ' example in a hidden field.
            Dim response As Sydatra.Services.ServiceResponse = Me._passwordService.ResetPassword(model.Code, model.NewPassword)
            If Not response.HasError Then
                result = Me.GetMessageResult("Password Reset", LorroZa_Services_Security.IPasswordService_Success_ResetPassword)
            Else
                Me.AddModelStateError(Of IPasswordService)(response.Error)
            End If
        End If
        Return result
    End Function

    <HttpGet()> _
    Function PasswordChange(userName As String, Optional oldPassword As String = Nothing)
        ' OldPassword comes from the query argument when one is given. Otherwise it comes from the
        ' TempData entry that GetLoginErrorResult writes for expired passwords. Reading TempData
        ' marks the entry for removal, so it is available for this one request.
        Return Me.View(New PasswordChangeModel() With {
            .Username = userName,
            .OldPassword = If(oldPassword, TryCast(TempData("OldPassword"), String))
        })
    End Function

    <HttpPost()> _
    Function PasswordChange(model As PasswordChangeModel)
        Dim result As Global.System.Web.Mvc.ActionResult = Me.View(model)
        If (Me.ModelState.IsValid) Then
            ' The old password is sent along, so the service can check it before setting
            ' NewPassword.
            Dim response As Sydatra.Services.ServiceResponse = Me._passwordService.ChangePassword(model.Username, model.OldPassword, model.NewPassword)
            If (Not response.HasError) Then
                ' On success, the user is signed in with the new password by calling the LogIn
                ' POST action directly. With no return URL this ends at RedirectHome, or on the
                ' LogIn view if that login fails.
                result = Me.LogIn(New LoginModel() With {
                    .UserName = model.Username,
                    .Password = model.NewPassword
                })
            Else
                Me.AddModelStateError(Of IPasswordService)(response.Error)
            End If
        End If
        Return result
    End Function

#End Region

#Region " Registration Approval "

    ''' <summary>
    ''' The id goes to ApproveUser, and the outcome is always shown on the Message view. There is no
    ''' verb attribute, so any HTTP verb reaches this action.
    ''' </summary>
    Public Function Approval(id As String) As ActionResult
        Dim result As ActionResult = Nothing
        Dim response As Global.Sydatra.Services.ServiceResponse(Of LorroZa.Services.Security.UserDTO) = Me._registrationService.ApproveUser(id)
        If Not response.HasError Then
            result = Me.GetMessageResult("Approval Successful", LorroZa_Services_Security.IRegistrationService_Success_AccountApproval)
        Else
            result = Me.GetMessageResult(Of IRegistrationService)(response.Error, "Approval Failed", response.Error.Message)
        End If
        Return result
    End Function

#End Region

#Region " Messages "

    ''' <summary>
    ''' T selects the resource set for the error-code lookup. err is dereferenced, so it must not be
    ''' Nothing.
    ''' </summary>
    Function GetMessageResult(Of T)(err As Global.Sydatra.Services.ServiceError, name As String, text As String) As ActionResult
        Return Me.View("Message", New MessageModel(name, ResourceMessage.GetMessage(Of T)(err.Code, text)))
    End Function

    ''' <summary>
    ''' Both resource constants and raw service messages pass through FormatMessage before they are
    ''' placed in the Message view's model.
    ''' </summary>
    Function GetMessageResult(ByVal name As String, ByVal text As String) As ActionResult
        Return Me.View("Message", New MessageModel(name, ResourceMessage.FormatMessage(text)))
    End Function

#End Region

#Region " Redirection "

    Private Function RedirectHome() As ActionResult
        ' The app-relative path is resolved through the client environment, so the redirect target
        ' follows the application's root.
        Return New RedirectResult(Sydatra.Client.Environment.ClientEnvironment.ResolveUrl("~/Hub/Home"))
    End Function

    Private Function GetLoginErrorResult(ByVal model As LoginModel, ByVal err As LoginError) As ActionResult
        Dim result As ActionResult = Nothing
        ' For an expired password, the typed password goes into TempData so it survives the
        ' redirect and pre-fills OldPassword. The user name travels as a route value.
        If err.Code = LoginError.Codes.PasswordExpired Then
            TempData("OldPassword") = model.Password
            result = RedirectToAction("PasswordChange", New With {.userName = model.UserName})
        Else
            ' Every other code redisplays the form with a form-level error resolved for
            ' ILoginService.
            AddModelStateErrorOnLogin(err)
            result = View("LogIn", model)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Determines if local registration is disabled.
    ''' </summary>
    Private Function RegistrationDisabled() As Boolean
        ' Each call queries the service, and the response's Data holds the current
        ' RegistrationMode.
        Return _registrationService.GetRegistrationMode.Data = Global.LorroZa.Services.Security.RegistrationMode.Disabled
    End Function

    ''' <summary>
    ''' Determines if local registration requires approval.
    ''' </summary>
    Private Function RegistrationRequiresApproval() As Boolean
        ' This is a separate service query from RegistrationDisabled; Register's POST calls it
        ' only after a successful registration.
        Return _registrationService.GetRegistrationMode.Data = Global.LorroZa.Services.Security.RegistrationMode.RequiresApproval
    End Function

    Private Sub AddModelStateError(Of T)(err As Global.Sydatra.Services.ServiceError)
        ' The empty key makes this a model-level error, which shows in a validation summary rather
        ' than next to a field.
        ModelState.AddModelError("", ResourceMessage.GetMessage(Of T)(err.Code, err.Message))
    End Sub

    Private Sub AddModelStateErrorOnLogin(err As LoginError)
        ' Same as AddModelStateError, but the message is resolved for ILoginService from the
        ' LoginError's code and message.
        ModelState.AddModelError("", Global.LorroZa.Web.Resources.ResourceMessage.GetMessage(Of Global.LorroZa.Services.Security.ILoginService)(err.Code, err.Message))
    End Sub

#End Region

End Class
