' Fetches a resource's bytes from the remote resource service and wraps them in a memory stream,
' returning Nothing when the service reports an error.
Imports System.IO
Imports LorroZa.Services.Resources

Namespace Resources

  Public Class ResourceServer

#Region " Private Variables "
    Private Shared _resourceService As IResourceService = New Services.Resources.ResourceServiceClient
#End Region

#Region " Public Shared functions "


    Public Shared Function GetFile(ByVal path As String) As MemoryStream
      If path Is Nothing Then Throw New ArgumentException(NameOf(path))

      Dim stream As MemoryStream = Nothing
      ' The service is asked for the lowercased, forward-slash form of the path, with the
      ' working-directory root stripped off.
      Dim httpPath As String = ResourcePath.ToHttpPath(path)

      Dim resp As Sydatra.Services.ServiceResponse(Of FileDTO) = _resourceService.GetFile(httpPath)

      If Not resp.HasError Then
        stream = New MemoryStream(resp.Data.Content)
      End If

      Return stream
    End Function


#End Region

  End Class

End Namespace
