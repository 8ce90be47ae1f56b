' Places uploads in an "Uploads" folder under the working directory, so D:\work gives
' D:\work\Uploads. When no working directory is specified, Bind returns Nothing.
Imports Sydatra.Client.Environment
Imports System.IO

Namespace Environment

    Public Class UploadsDirectoryBinder : Inherits BoundProperty(Of String, UploadsDirectoryBinder)


        Protected Overrides Function Bind() As String
            Dim value As String = Nothing

            If ClientEnvironment.IsDirectorySpecified(ClientEnvironment.WorkingDirectory) Then
                value = Path.Combine(ClientEnvironment.WorkingDirectory, "Uploads")
            End If

            Return value
        End Function

    End Class

End Namespace
