' Authenticates a Windows user by sending only the user name to the login service, which makes the
' decision. Login turns the service response into a LoginResult and copies the error code and
' message when it fails. RequiresLoginOnSessionStart returns True. IsAuthenticationModeAligned
' holds only when the service and the client environment both use Windows mode.
Imports Sydatra.Client.Environment
Imports System.Security.Principal
Imports System.Web
Imports LorroZa.Services.Security
Imports Sydatra.Client

Namespace Authentication

    Public Class WindowsAuthenticator : Inherits Authenticator

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function Login(Optional ByVal credentials As AuthenticatorCredentials = Nothing) As LoginResult
            'Must use DTO because when running in Window Auth web-app web-client tier
            'is running as the service so it errors out with Access Denied to SharedObjects
            Dim serviceClient As New LoginServiceClient()
            ' Credentials must not be Nothing, even though the parameter is optional, because its
            ' UserName is read with no check.
            Dim response = serviceClient.Login(New CredentialsDTO() With {.Username = credentials.UserName})
            If Not response.HasError() Then Return New LoginResult(True)
            Return New LoginResult(False, New LoginError() With {.Code = response.Error.Code, .Message = response.Error.Message})
        End Function

        Public Overrides Function RequiresLoginOnSessionStart() As Boolean
            Return True
        End Function

        Protected Overrides Function IsAuthenticationModeAligned() As Boolean
            Return ServiceAuthMode = LorroZa.Services.Security.AuthenticationMode.Windows _
                    AndAlso Sydatra.Client.Environment.ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.Windows
        End Function

    End Class

End Namespace
