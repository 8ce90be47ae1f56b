' Reads the application URL from the setting service under the key "sys.application.url" for
' ClientEnvironment.ApplicationUrl. A service error becomes an Exception carrying its message.
Imports LorroZa.Services.Settings
Imports Sydatra.Client.Environment

Namespace Environment

    Public Class ApplicationUrlBinder : Inherits BoundProperty(Of String, ApplicationUrlBinder)


        Protected Overrides Function Bind() As String
            Dim serviceClient As New SettingServiceClient()

            Dim response = serviceClient.GetString("sys.application.url")
            If response.HasError Then Throw New Exception(response.Error.Message)

            Return response.Data
        End Function

    End Class


End Namespace
