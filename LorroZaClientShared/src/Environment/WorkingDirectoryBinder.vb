' Reads the working directory from the setting "sys.application.work.directory" through the
' setting service. A service error throws an Exception with its message.
Imports Sydatra.Client.Environment
Imports LorroZa.Services.Settings

Namespace Environment

    Public Class WorkingDirectoryBinder : Inherits WorkingDirectoryBinding

        Protected Overrides Function Bind() As String
            Dim workingDirectory As String = Nothing
            Dim serviceClient As New SettingServiceClient()
            Dim response = serviceClient.GetString("sys.application.work.directory")

            If Not response.HasError Then
                workingDirectory = response.Data
            Else
                Throw New Exception(response.Error.Message)
            End If

            ' A Nothing value from the service raises WorkingDirectoryNotSetException instead of
            ' being returned.
            If workingDirectory Is Nothing Then
                Throw New WorkingDirectoryNotSetException()
            End If

            Return workingDirectory
        End Function


    End Class


End Namespace
