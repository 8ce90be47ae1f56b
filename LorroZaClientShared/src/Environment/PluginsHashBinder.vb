' Fetches the plugins hash from the plugin service for ClientEnvironment.PluginsHash. When the
' response carries an error, Bind throws an Exception with that error's message instead of
' returning.
Imports Sydatra.Client.Environment
Imports Sydatra.Services.Plugins

Namespace Environment

    Public Class PluginsHashBinder : Inherits BoundProperty(Of String, PluginsHashBinder)


        Protected Overrides Function Bind() As String
            Dim value As String = Nothing
            Dim serviceClient = New PluginServiceClient()
            Dim response = serviceClient.GetPluginsHash()

            If Not response.HasError Then
                value = response.Data
            Else
                Throw New Exception(response.Error.Message)
            End If

            Return value
        End Function


    End Class


End Namespace
