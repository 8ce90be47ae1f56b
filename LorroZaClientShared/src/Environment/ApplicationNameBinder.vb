Imports LorroZa.Services.Settings
Imports Sydatra.Client.Environment

Namespace Environment

    ''' <summary>
    ''' Supplies the application name as a string, read from the settings service under the key
    ''' "sys.application.name".
    ''' </summary>
    Public Class ApplicationNameBinder : Inherits BoundProperty(Of String, ApplicationNameBinder)


        Protected Overrides Function Bind() As String
            Dim value As String = Nothing

            Dim serviceClient As New SettingServiceClient()

            ' Any service error is rethrown as an Exception carrying the service message.
            Dim response = serviceClient.GetString("sys.application.name")

            ' A successful response carries the name in Data; an error response never returns a
            ' value.
            If Not response.HasError Then
                value = response.Data
            Else
                Throw New Exception(response.Error.Message)
            End If


            ' Only reached on success, because the error branch throws.
            Return value
        End Function

    End Class


End Namespace
