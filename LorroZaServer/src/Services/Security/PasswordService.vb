Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Security
Imports LorroZa.Services
Imports LorroZa.Services.Security

Namespace Services.Security
    Friend NotInheritable Class PasswordService
        Inherits ServiceHost(Of IPasswordService, PasswordService)
        Implements IPasswordService

#Region "Password Services"

#Region "Services"

        ''' <summary>
        ''' Change the password for a user given the old password.
        ''' </summary>
        <SessionOperation>
        Friend Function ChangePassword(username As String, <NotLogged> oldPassword As String, <NotLogged> newPassword As String) As ServiceResponse Implements IPasswordService.ChangePassword
            LorroZa.Server.Security.SecuritySettings.CheckLocalAuth()

            ' Load the user.
            Dim account = LoadUserByName(username)

            ' Check that the password is correct. A wrong one counts as a failed login, so the
            ' error is answered, not thrown, and the count is kept.
            If (Not (account.Properties.VerifyPassword(oldPassword))) Then
                account.LoginFailed()
                Dim rsp As New ServiceResponse()
                rsp.SetError(PasswordError.USER_PASSWORD_INCORRECT, My.Resources.PASSWORD_INCORRECT)
                Return rsp
            End If

            ' Check that the account is not locked, as the login does.
            If (account.IsLocked) Then
                Throw New ServiceException(ServiceError.AccessDenied, My.Resources.LOGIN_ACCOUNT_LOCKED)
            End If

            ' Check that the password is different.
            If (String.Equals(newPassword, oldPassword)) Then
                Throw New ServiceException(PasswordError.PASSWORD_NOT_DIFFERENT, My.Resources.PASSWORD_NOT_DIFFERENT)
            End If

            ' Check that passwords are allowed.
            ValidatePassword(newPassword)

            ' Update the password.
            account.Properties.SetPassword(newPassword)
            account.IsLocked = False
            account.IsPasswordChangeRequired = False

            ' Log the password change.
            Log.InfoFormat("User '{0}' successfully changed password.", account.Name)

            ' Send the password changed mail.
            PasswordChangedMessage.Send(account)

            ' Done.
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Updates a user's password.
        ''' </summary>
        <SessionOperation>
        Friend Function SetPassword(username As String, <NotLogged> newPassword As String) As ServiceResponse Implements IPasswordService.SetPassword
            LorroZa.Server.Security.SecuritySettings.CheckLocalAuth()

            ' Load the user.
            Dim account = LoadUserByName(username)

            ' Check that passwords are allowed.
            ValidatePassword(newPassword)

            ' Update the password.
            account.IsLocked = False
            account.IsPasswordChangeRequired = True
            account.IsVerified = True
            account.Properties.SetPassword(newPassword)
            account.Properties.ClearPasswordResetCode()
            account.Properties.ResetFailedLogins()

            ' Log the password changed.
            Dim admin = User.GetCurrentUser
            Log.InfoFormat("User '{0}' successfully set password for user '{1}'.", admin.Name, account.Name)

            ' Done.
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Create a password reset code.
        ''' </summary>
        <SessionOperation>
        Friend Function RequestPasswordReset(email As String) As ServiceResponse Implements IPasswordService.RequestPasswordReset
            LorroZa.Server.Security.SecuritySettings.CheckLocalAuth()

            ' Resolve the email to a user.
            Dim account = User.LoadByEmail(email)
            If (account Is Nothing OrElse account.IsDisabled OrElse (Not (account.IsVerified))) Then
                ' User is invalid so send an error message for security.
                PasswordResetErrorMessage.Send(email)
            Else
                ' User is valid so allow reset.
                PasswordResetMessage.Send(account)
            End If

            ' Done.
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Reset a user's password given their password reset code.
        ''' </summary>
        <SessionOperation>
        Friend Function ResetPassword(code As String, <NotLogged> newPassword As String) As ServiceResponse Implements IPasswordService.ResetPassword
            LorroZa.Server.Security.SecuritySettings.CheckLocalAuth()

            ' Load the user.
            Dim account = LoadUserByResetCode(code)

            ' Check that passwords are allowed.
            ValidatePassword(newPassword)

            ' Update the password.
            account.IsLocked = False
            account.Properties.SetPassword(newPassword)
            account.Properties.ClearPasswordResetCode()
            account.Properties.ResetFailedLogins()

            ' Send the password changed mail.
            PasswordChangedMessage.Send(account)

            ' Done.
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Validates the password reset code.
        ''' </summary>
        <SessionOperation>
        Friend Function ValidatePasswordResetCode(code As String) As ServiceResponse Implements IPasswordService.ValidatePasswordResetCode
            LorroZa.Server.Security.SecuritySettings.CheckLocalAuth()

            ' Validate the reset code.
            LoadUserByResetCode(code)

            ' Done.
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Load the password policy.
        ''' </summary>
        <SessionOperation>
        Friend Function LoadPasswordPolicy() As ServiceResponse(Of PasswordPolicyDTO) Implements IPasswordService.LoadPasswordPolicy
            ' Load the current policy.
            Dim item = PasswordPolicy.Load()

            ' Map to a DTO.
            Dim dto As PasswordPolicyDTO
            dto = New PasswordPolicyDTO
            dto.MinLength = item.MinLength
            dto.MinUpper = item.MinUpper
            dto.MinLower = item.MinLower
            dto.MinDigits = item.MinDigits
            dto.MinSpecial = item.MinSpecial

            ' Done.
            Return New ServiceResponse(Of PasswordPolicyDTO)(dto)
        End Function

        ''' <summary>
        ''' Save the password policy.
        ''' </summary>
        <SessionOperation>
        Friend Function SavePasswordPolicy(src As PasswordPolicyDTO) As ServiceResponse Implements IPasswordService.SavePasswordPolicy
            ' Map to the object.
            Dim item As PasswordPolicy
            item = New PasswordPolicy
            item.MinLength = src.MinLength
            item.MinUpper = src.MinUpper
            item.MinLower = src.MinLower
            item.MinDigits = src.MinDigits
            item.MinSpecial = src.MinSpecial

            ' Save.
            item.Save()

            ' Done.
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Get the password policy message.
        ''' </summary>
        <SessionOperation>
        Friend Function GetPasswordPolicyMessage() As ServiceResponse(Of String) Implements IPasswordService.GetPasswordPolicyMessage
            Return New ServiceResponse(Of String)(PasswordPolicy.Load.ToString)
        End Function

#End Region ' Services

#Region "Helpers"

        ''' <summary>
        ''' Load a user by name.
        ''' </summary>
        Private Shared Function LoadUserByName(username As String) As User
            ' Load the user.
            Dim account = User.LoadByName(username)
            If (account Is Nothing) Then
                Throw New ServiceException(PasswordError.USER_NOT_FOUND, My.Resources.PASSWORD_USER_NOT_FOUND, username)
            End If

            ' Done.
            Return account
        End Function

        ''' <summary>
        ''' Load the User by the password reset code. Also check that the code is not expired.
        ''' </summary>
        Private Shared Function LoadUserByResetCode(code As String) As User
            ' Load the user.
            Dim account = User.LoadByPasswordResetCode(code)
            If (account Is Nothing) Then
                Throw New ServiceException(PasswordError.RESET_CODE_NOT_FOUND, My.Resources.PASSWORD_RESET_CODE_NOT_FOUND)
            End If
            If (account.Properties.HasPasswordResetCodeExpired) Then
                Throw New ServiceException(PasswordError.RESET_CODE_EXPIRED, My.Resources.PASSWORD_RESET_CODE_EXPIRED)
            End If

            ' Done.
            Return account
        End Function

        ''' <summary>
        ''' Validate the password against the password policy.
        ''' </summary>
        Private Shared Sub ValidatePassword(password As String)
            ' Load the current policy.
            Dim policy = PasswordPolicy.Load

            ' Validate where blacklisted, or does not validate against min constraints.
            If (Not (policy.IsAllowed(password))) Then
                Throw New ServiceException(PasswordError.NOT_ALLOWED, My.Resources.PASSWORD_NOT_ALLOWED)
            End If
            If (Not (policy.IsValid(password))) Then
                Throw New ServiceException(PasswordError.NOT_ALLOWED, policy.ToString)
            End If
        End Sub

#End Region ' Helpers

#End Region ' Password Services

    End Class

End Namespace
