Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports LorroZa.Server.Security
Imports LorroZa.Services.Security


Namespace Services.Security
    ''' <summary>
    ''' Login service that picks a login path from the configured authentication mode. It funnels
    ''' each path through the shared Login checks, and Register creates accounts on first sight of a
    ''' name.
    ''' </summary>
    Friend NotInheritable Class LoginService
        Inherits ServiceHost(Of ILoginService, LoginService)
        Implements ILoginService

        ''' <summary>
        ''' Shared by all instances, so at most one login in this process is inside the lock at a
        ''' time. Two requests for the same new name therefore cannot both pass the not-found lookup
        ''' and both register.
        ''' </summary>
        Private Shared ReadOnly LoginLock As New Object()

        <SessionOperation>
        Friend Function GetApplicationID() As ServiceResponse(Of String) Implements ILoginService.GetApplicationID
            Return New ServiceResponse(Of String)(Application.ID)
        End Function

        <SessionOperation>
        Friend Function GetAuthenticationMode() As ServiceResponse(Of AuthenticationMode) Implements ILoginService.GetAuthenticationMode
            Return New ServiceResponse(Of AuthenticationMode)(SecuritySettings.GetAuthMode())
        End Function


        ''' <summary>
        ''' The mode is read once, before the lock. Each case returns from inside the SyncLock,
        ''' which releases the lock on exit.
        ''' </summary>
        <SessionOperation()>
        Friend Function Login(credentials As CredentialsDTO) As ServiceResponse(Of UserDTO) Implements ILoginService.Login
            Dim auth = SecuritySettings.GetAuthMode()

            SyncLock LoginLock
                Select Case auth
                    Case AuthenticationMode.Azure
                        Return LoginAzure(credentials)

                    Case AuthenticationMode.Local
                        Return LoginLocal(credentials)

                    Case AuthenticationMode.Windows
                        Return LoginWindows(credentials)

                End Select
            End SyncLock

            ' Reached only when the mode matches none of the three cases above.
            Throw New ServiceException(8, "Unknown authentication mode.")
        End Function

        ''' <summary>
        ''' Looks up the name and registers an unknown one on the spot without domain sync. It then
        ''' runs the shared status checks.
        ''' </summary>
        Private Shared Function LoginAzure(credentials As CredentialsDTO) As ServiceResponse(Of UserDTO)
            ' A null, empty or whitespace username is rejected with code 5 before any lookup.
            If String.IsNullOrWhiteSpace(credentials.Username) Then
                Throw New ServiceException(5, My.Resources.LOGIN_INVALID_CREDENTIALS)
            End If

            Dim usr = User.LoadByName(credentials.Username)

            If usr Is Nothing Then
                usr = LoginService.Register(credentials.Username, False)
            End If

            Dim rsp As New ServiceResponse(Of UserDTO)()

            ' Login records failures in rsp instead of throwing, and rsp.Data is still filled
            ' below when an error was set.
            LoginService.Login(rsp, usr, False)

            rsp.Data = UserService.Convert(usr)

            Return rsp
        End Function

        ''' <summary>
        ''' An unknown user throws, while a wrong password returns a response carrying code 5. Both
        ''' use the same message, so the caller cannot tell the two apart.
        ''' </summary>
        Private Function LoginLocal(credentials As CredentialsDTO) As ServiceResponse(Of UserDTO)
            If String.IsNullOrWhiteSpace(credentials.Username) Then
                Throw New ServiceException(5, My.Resources.LOGIN_INVALID_CREDENTIALS)
            End If

            Dim usr = User.LoadByName(credentials.Username)

            If usr Is Nothing Then
                Log.WarnFormat("User '{0}' not found.", credentials.Username)
                Throw New ServiceException(5, My.Resources.LOGIN_INVALID_CREDENTIALS)
            End If

            Dim rsp As New ServiceResponse(Of UserDTO)()

            If Not usr.Properties.VerifyPassword(credentials.Password) Then
                Log.WarnFormat("User '{0}' provided an incorrect password.", usr.Name)
                usr.LoginFailed()

                ' Only the error is set on this branch, so rsp.Data stays unset.
                rsp.SetError(5, My.Resources.LOGIN_INVALID_CREDENTIALS)
            Else
                LoginService.Login(rsp, usr, False)

                rsp.Data = UserService.Convert(usr)
            End If

            Return rsp
        End Function

        ''' <summary>
        ''' Unknown names are registered with domain sync on. The exists flag then turns login-time
        ''' sync on only for users that were already stored, because Register has just run
        ''' OnRegister for new ones.
        ''' </summary>
        Private Shared Function LoginWindows(credentials As CredentialsDTO) As ServiceResponse(Of UserDTO)
            If String.IsNullOrWhiteSpace(credentials.Username) Then
                Throw New ServiceException(5, My.Resources.LOGIN_USERNAME_REQUIRED)
            End If

            Dim usr = User.LoadByName(credentials.Username)
            Dim exists = True

            If usr Is Nothing Then
                usr = LoginService.Register(credentials.Username, True)
                exists = False
            End If

            Dim rsp As New ServiceResponse(Of UserDTO)()

            LoginService.Login(rsp, usr, exists)

            rsp.Data = UserService.Convert(usr)

            Return rsp
        End Function


        ''' <summary>
        ''' Runs the checks in a fixed order, and the first one that fails sets its code and stops.
        ''' The order is disabled 1, locked 2, not approved 3, not verified 4, unlicensed 7,
        ''' password change 6. For example, a user who is both locked and unapproved gets code 2.
        ''' </summary>
        Private Shared Sub Login(rsp As ServiceResponse, usr As User, sync As Boolean)
            If usr.IsDisabled Then
                Log.WarnFormat("User '{0}' is disabled.", usr.Name)
                rsp.SetError(1, My.Resources.LOGIN_ACCOUNT_DISABLED)
                Return
            End If

            If usr.IsLocked Then
                Log.WarnFormat("User '{0}' is locked.", usr.Name)
                rsp.SetError(2, My.Resources.LOGIN_ACCOUNT_LOCKED)
                Return
            End If

            If Not usr.IsApproved Then
                Log.WarnFormat("User '{0}' is not approved.", usr.Name)
                rsp.SetError(3, My.Resources.LOGIN_ACCOUNT_NOT_APPROVED)
                Return
            End If

            If Not usr.IsVerified Then
                Log.WarnFormat("User '{0}' is not verified.", usr.Name)
                rsp.SetError(4, My.Resources.LOGIN_ACCOUNT_NOT_VERIFIED)
                Return
            End If

            If usr.LicenseType = UserLicenseType.None Then
                Log.WarnFormat("User '{0}' is not licensed.", usr.Name)
                rsp.SetError(7, My.Resources.LOGIN_ACCOUNT_NOT_LICENSED)
                Return
            End If

            If usr.IsPasswordChangeRequired Then
                Log.WarnFormat("User '{0}' must change password.", usr.Name)
                rsp.SetError(6, My.Resources.LOGIN_PASSWORD_CHANGE_REQUIRED)
                Return
            End If

            ' Sync, the LastLogin stamp and the cache clear happen only after every check has
            ' passed.
            If sync Then
                SyncUserTask.OnLogin(usr)
            End If

            usr.LastLogin = DateTime.Now

            ' Cached user query results are dropped after each successful login.
            UserQueriesCache.Instance.Clear()

            Log.InfoFormat("User '{0}' successfully logged in.", usr.Name)
        End Sub

        ''' <summary>
        ''' Throws when registration is disabled. Otherwise it builds, stores and announces the new
        ''' user, with approval and license set by the registration mode.
        ''' </summary>
        Private Shared Function Register(username As String, sync As Boolean) As User
            Dim regMode = SecuritySettings.GetRegistrationMode()

            If regMode = RegistrationMode.Disabled Then
                ' Code 0 comes back as an exception rather than as a response error.
                Throw New ServiceException(0, My.Resources.LOGIN_ACCESS_DENIED)
            End If

            Dim newUser = New User(username, Nothing)

            If sync Then
                ' Runs before the approval and license fields below are assigned.
                SyncUserTask.OnRegister(newUser)
            End If

            ' With AutoApprove the user is approved and licensed at once. With AwaitApproval the
            ' user stays unapproved with an approval code, so Login answers code 3. Any other mode
            ' leaves these fields as the constructor set them.
            If regMode = RegistrationMode.AutoApprove Then
                newUser.IsApproved = True
                newUser.LicenseType = MaxUserValidator.GetLicenseType()
            ElseIf regMode = RegistrationMode.AwaitApproval Then
                newUser.IsApproved = False
                newUser.Properties.SetApprovalCode()
            End If

            ' Every registered user is marked verified, so check 4 never blocks a newly registered
            ' account.
            newUser.IsVerified = True

            newUser.Persist()

            ' Flushed so the new user is written before the message is sent and before the
            ' caller's Login runs.
            CurrentSession.Flush()

            Log.InfoFormat("New User '{0}' registered.", newUser.Name)

            AccountRegisteredMessage.Send(newUser)

            Return newUser
        End Function


    End Class

End Namespace
