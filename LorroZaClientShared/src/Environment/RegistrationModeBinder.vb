' Reads the registration mode from the registration service for
' ClientEnvironment.RegistrationMode, and throws an Exception with the service message on error.
Imports Sydatra.Client.Environment
Imports LorroZa.Services.Storage
Imports LorroZa.Services.Settings
Imports LorroZa.Services.Security

Namespace Environment

    Public Class RegistrationModeBinder : Inherits BoundProperty(Of LorroZa.Services.Security.RegistrationMode, RegistrationModeBinder)


        Protected Overrides Function Bind() As LorroZa.Services.Security.RegistrationMode
            ' Starts as Disabled, but every path either replaces it with the service value or
            ' throws, so this initial value is never what gets returned.
            Dim value As LorroZa.Services.Security.RegistrationMode = LorroZa.Services.Security.RegistrationMode.Disabled
            Dim serviceClient As New LorroZa.Services.Security.RegistrationServiceClient()

            Dim response = serviceClient.GetRegistrationMode

            If Not response.HasError Then
                value = response.Data
            Else
                Throw New Exception(response.Error.Message)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Always True, unlike EntityTemplateIdBinder's check for zero, so a bind is requested
        ''' whatever the current mode is.
        ''' </summary>
        Protected Overrides Function ShouldAttemptBind(value As LorroZa.Services.Security.RegistrationMode) As Boolean
            Return True
        End Function


    End Class

End Namespace
