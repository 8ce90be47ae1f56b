' Self-registration of users, covering reading the registration mode, registering, resending and
' confirming email verification, and approving accounts. RegisterUser validates the input, rejects
' duplicate names and emails, and creates an unverified user. Depending on the mode, that user is
' approved at once or given an approval code, and is always given a verification code.
' VerifyEmailAddress consumes the verification code, and ApproveUser consumes the approval code.
' Both read the registration mode from the security settings to decide when a license type is
' assigned.
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports PD = LorroZa.Core.Security
Imports PN = LorroZa.Core.Notifications
Imports PS = LorroZa.Server.Security
Imports PSI = LorroZa.Services.Security

Namespace Services.Security
Friend NotInheritable Class RegistrationService
    Inherits ServiceHost(Of PSI.IRegistrationService, RegistrationService)
    Implements PSI.IRegistrationService

    <SessionOperation>
    Friend Function GetRegistrationMode() As ServiceResponse(Of PSI.RegistrationMode) Implements PSI.IRegistrationService.GetRegistrationMode
        Dim mode = PS.SecuritySettings.GetRegistrationMode
        Return New ServiceResponse(Of PSI.RegistrationMode)(mode)
    End Function

    <SessionOperation>
    Friend Function RegisterUser(req As PSI.RegisterDTO) As ServiceResponse Implements PSI.IRegistrationService.RegisterUser

        PS.SecuritySettings.CheckLocalAuth()

        Dim mode = PS.SecuritySettings.GetRegistrationMode
        If mode = PSI.RegistrationMode.Disabled Then
            Throw New ServiceException(ServiceError.AccessDenied, My.Resources.REGISTRATION_DISABLED)
        End If

        ' Format checks run before the uniqueness queries, and the password is checked last. A
        ' duplicate name is therefore reported before a weak password.
        ValidateName(req.Username)
        ValidateEmail(req.Email)
        ValidateFirstName(req.FirstName)
        ValidateLastName(req.LastName)

        If PD.Identity.Exists(req.Username) Then
            Throw New ServiceException(ServiceError.RegistrationNameNotUnique, My.Resources.IDENTITY_NAME_NOT_UNIQUE, req.Username)
        End If

        If PD.User.ExistsByEmail(req.Email) Then
            Throw New ServiceException(ServiceError.RegistrationEmailNotUnique, My.Resources.REGISTRATION_EMAIL_NOT_UNIQUE, req.Email)
        End If

        ValidatePassword(req.Password)

        Dim user As New PD.User(req.Username, Nothing)
        user.FirstName = req.FirstName
        user.LastName = req.LastName

        ' A Disabled mode was already rejected above. Approval mode leaves the user unapproved and
        ' creates the code that ApproveUser later consumes.
        If mode = PSI.RegistrationMode.Immediate Then
            user.IsApproved = True
        ElseIf mode = PSI.RegistrationMode.Approval Then
            user.IsApproved = False
            user.Properties.SetApprovalCode()
        End If

        user.IsVerified = False
        ' The address is stored both as Email and as UnverifiedEmail. On verification the two are
        ' equal, so no change message is sent and UnverifiedEmail is simply cleared.
        user.Email = req.Email
        user.Properties.UnverifiedEmail = req.Email
        user.Properties.SetPassword(req.Password)
        user.Properties.SetVerificationCode()

        ' The user is persisted before any message is sent, so the messages refer to a stored
        ' account.
        user.Persist()

        Log.InfoFormat("New User '{0}' registered.", user.Name)

        VerificationMessage.Send(user)
        AccountRegisteredMessage.Send(user)
        Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Function ResendVerification(email As String) As ServiceResponse Implements PSI.IRegistrationService.ResendVerification

        PS.SecuritySettings.CheckLocalAuth()

        ValidateEmail(email)
        Dim usr = PD.User.LoadByEmail(email)
        ' An unknown or already verified address receives an error message, yet the call still
        ' returns OK. The response is the same whether or not the address belongs to an account.
        If usr Is Nothing OrElse usr.IsVerified Then
            VerificationErrorMessage.Send(email)
            Return ServiceResponse.OK
        End If
        ' A fresh verification code is set before the message is sent, so the message carries it.
        usr.Properties.SetVerificationCode()
        VerificationMessage.Send(usr)
        Return ServiceResponse.OK
    End Function

    <SessionOperation>
    Friend Function VerifyEmailAddress(code As String) As ServiceResponse Implements PSI.IRegistrationService.VerifyEmailAddress

        PS.SecuritySettings.CheckLocalAuth()

        Dim user = PD.User.LoadByVerificationCode(code)
        ' A missing code and an expired code produce different error codes, so the caller can
        ' offer a resend for the expired case.
        If user Is Nothing Then
            Throw New ServiceException(ServiceError.RegistrationVerificationCodeNotFound, My.Resources.REGISTRATION_VERIFICATION_CODE_NOT_FOUND)
        ElseIf user.Properties.HasVerificationCodeExpired() Then
            Throw New ServiceException(ServiceError.RegistrationVerificationCodeExpired, My.Resources.REGISTRATION_VERIFICATION_CODE_EXPIRED)
        Else
            ' A pending address replaces Email only when it differs. For example, Email a@x with
            ' UnverifiedEmail b@x becomes b@x, and the change message gets a@x as the previous
            ' address. The pending value is cleared in both cases.
            If Not String.IsNullOrWhiteSpace(user.Properties.UnverifiedEmail) Then
                If Not String.Equals(user.Email, user.Properties.UnverifiedEmail) Then
                    Dim prevEmail = user.Email
                    user.Email = user.Properties.UnverifiedEmail
                    EmailChangedMessage.Send(user, prevEmail)
                End If
                user.Properties.UnverifiedEmail = Nothing
            End If
            ' In Immediate mode the license is assigned on verification, while in Approval mode
            ' ApproveUser assigns it.
            If PS.SecuritySettings.GetRegistrationMode = PSI.RegistrationMode.Immediate Then
                user.LicenseType = PD.MaxUserValidator.GetLicenseType
            End If
            user.IsVerified = True
            user.Properties.ClearVerificationCode()
            Return ServiceResponse.OK
        End If
    End Function

    <SessionOperation>
    Friend Function ApproveUser(code As String) As ServiceResponse(Of PSI.UserDTO) Implements PSI.IRegistrationService.ApproveUser

        Dim user = PD.User.LoadByApprovalCode(code)
        If user Is Nothing Then
            Throw New ServiceException(ServiceError.RegistrationApprovalCodeNotFound, My.Resources.REGISTRATION_APPROVAL_CODE_NOT_FOUND)
        Else
            ' The code is cleared even for a user who is already approved. The license and the
            ' approval message happen only on the first approval, and the user is returned either
            ' way.
            user.Properties.ClearApprovalCode()
            If Not user.IsApproved Then
                user.IsApproved = True
                user.LicenseType = PD.MaxUserValidator.GetLicenseType()
                AccountApprovedMessage.Send(user)
            End If
            Dim dto = UserService.Convert(user)
            Return New ServiceResponse(Of PSI.UserDTO)(dto)
        End If
    End Function

    Private Shared Sub ValidateName(name As String)

        If String.IsNullOrWhiteSpace(name) Then
            Throw New ServiceException(ServiceError.RegistrationNameRequired, My.Resources.REGISTRATION_NAME_REQUIRED)
        End If
        ' Usernames allow up to 255 characters, and emails at most 50.
        If name.Length > 255 Then
            Throw New ServiceException(ServiceError.RegistrationNameTooLong, My.Resources.REGISTRATION_NAME_TOO_LONG, 255)
        End If
    End Sub

    Private Shared Sub ValidateEmail(email As String)

        If String.IsNullOrWhiteSpace(email) Then
            Throw New ServiceException(ServiceError.RegistrationEmailRequired, My.Resources.REGISTRATION_EMAIL_REQUIRED)
        End If
        If email.Length > 50 Then
            Throw New ServiceException(ServiceError.RegistrationEmailTooLong, My.Resources.REGISTRATION_EMAIL_TOO_LONG, 50)
        End If
        ' Address syntax is checked before the domain, so a malformed address reports the syntax
        ' error.
        If Not PN.MailServerSettings.IsValidAddress(email) Then
            Throw New ServiceException(ServiceError.RegistrationEmailInvalid, My.Resources.REGISTRATION_EMAIL_INVALID)
        End If
        If Not PN.MailServerSettings.IsValidDomain(email) Then
            Throw New ServiceException(ServiceError.RegistrationEmailInvalidDomain, My.Resources.REGISTRATION_EMAIL_INVALID_DOMAIN)
        End If
    End Sub

    Private Shared Sub ValidateFirstName(name As String)

        ' First and last names are optional, and only their length is checked when given.
        If Not String.IsNullOrWhiteSpace(name) Then
            If name.Length > 50 Then
                Throw New ServiceException(ServiceError.RegistrationFirstNameTooLong, My.Resources.REGISTRATION_FIRST_NAME_TOO_LONG, 50)
            End If
        End If
    End Sub

    Private Shared Sub ValidateLastName(name As String)

        If Not String.IsNullOrWhiteSpace(name) Then
            If name.Length > 50 Then
                Throw New ServiceException(ServiceError.RegistrationLastNameTooLong, My.Resources.REGISTRATION_LAST_NAME_TOO_LONG, 50)
            End If
        End If
    End Sub

    Private Shared Sub ValidatePassword(password As String)

        If String.IsNullOrWhiteSpace(password) Then
            Throw New ServiceException(ServiceError.RegistrationPasswordRequired, My.Resources.REGISTRATION_PASSWORD_REQUIRED)
        End If

        ' Both failures share one error code. IsAllowed failures use a fixed message, while
        ' IsValid failures return the policy's own text from ToString.
        Dim policy = PD.PasswordPolicy.Load()
        If Not policy.IsAllowed(password) Then
            Throw New ServiceException(ServiceError.RegistrationPasswordNotAllowed, My.Resources.REGISTRATION_PASSWORD_NOT_ALLOWED)
        End If
        If Not policy.IsValid(password) Then
            Throw New ServiceException(ServiceError.RegistrationPasswordNotAllowed, policy.ToString)
        End If
    End Sub
End Class
End Namespace
