' Works out the client authentication mode from web configuration. Bind reads the mode of the
' system.web/authentication section. Windows maps straight to Windows, None defers to the
' appSetting "authentication:type", and any other mode throws. Only "local" and "azuread" are
' accepted for that setting.
Imports Sydatra.Client.Environment
Imports System.Web.Configuration

Namespace Environment

    Public Class AuthenticationModeBinder : Inherits AuthenticationModeBinding

        ''' <summary>
        ''' The keys are lower case because AppSetting lowers the configured value, so "AzureAD" and
        ''' "azuread" both map to AzureAD.
        ''' </summary>
        Private _authMap As New Dictionary(Of String, ClientEnvironment.AuthenticationModes)() From {
            {"local", ClientEnvironment.AuthenticationModes.Local},
            {"azuread", ClientEnvironment.AuthenticationModes.AzureAD}}

        Private ReadOnly Property AppSetting() As String
            Get
                Try
                    ' A missing setting returns Nothing, and calling ToLower on it raises the
                    ' error caught below.
                    Return WebConfigurationManager.AppSettings("authentication:type").ToLower()
                Catch ex As Exception
                    Throw New Exception("AppSetting ""authentication:type"" not found.")
                End Try
            End Get
        End Property

        Protected Overrides Function Bind() As ClientEnvironment.AuthenticationModes
            Dim authMode = CType(WebConfigurationManager.GetSection("system.web/authentication"), System.Web.Configuration.AuthenticationSection).Mode

            Select Case authMode

                Case AuthenticationMode.Windows
                    Return ClientEnvironment.AuthenticationModes.Windows

                Case AuthenticationMode.None
                    Return GetCustomAuthMode()

                Case Else
                    Throw New Exception($"Authentication mode ""{authMode}"" is not supported.")

            End Select

        End Function

        Private Function GetCustomAuthMode() As ClientEnvironment.AuthenticationModes
            Try
                ' An unknown value makes the dictionary throw, and the error is rethrown naming
                ' that value; for example, "forms" fails here.
                Return _authMap(AppSetting)
            Catch ex As Exception
                Throw New Exception($"Value ""{AppSetting}"" for AppSetting ""authentication:type"" is not valid.")
            End Try
        End Function
    End Class

End Namespace
