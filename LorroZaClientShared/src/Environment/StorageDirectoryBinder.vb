' Finds the storage directory as the root path of the repository loaded from the storage service,
' for ClientEnvironment.StorageDirectory. A service error throws an Exception with its message.
Imports Sydatra.Client.Environment
Imports System.Web
Imports LorroZa.Services.Storage
Imports LorroZa.Services.Settings


Namespace Environment

    Public Class StorageDirectoryBinder : Inherits BoundProperty(Of String, StorageDirectoryBinder)


        Protected Overrides Function Bind() As String
            Dim value As String = Nothing

            Dim serviceClient As New StorageServiceClient()

            Dim response = serviceClient.LoadRepository()

            If Not response.HasError Then
                value = response.Data.RootPath
            Else
                Throw New Exception(response.Error.Message)
            End If

            ' A repository with no root path counts as not set up and raises
            ' RepositoryNotSetException with its resource message.
            If value Is Nothing Then
                Throw New RepositoryNotSetException()
            End If


            Return value
        End Function

    End Class

End Namespace
