' Supplies the application ID for ClientEnvironment.ApplicationID by asking the login service. A
' service error is rethrown as a plain Exception carrying the service's message, so no value is
' returned in that case.
Imports Sydatra.Client.Environment
Imports LorroZa.Services.Security

Namespace Environment

    Public Class ApplicationIdBinder : Inherits BoundProperty(Of String, ApplicationIdBinder)


        Protected Overrides Function Bind() As String
            Dim value As String = Nothing
            Dim serviceClient = New LorroZa.Services.Security.LoginServiceClient()

            Dim response = serviceClient.GetApplicationID()
            If Not response.HasError Then
                value = response.Data
            Else
                Throw New Exception(response.Error.Message)
            End If


            Return value
        End Function

    End Class

End Namespace
