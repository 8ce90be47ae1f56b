Imports System.IO

Namespace Resources

  ''' <summary>
  ''' Looks in the disk cache first and falls back to the resource server.
  ''' </summary>
  Public NotInheritable Class ResourceManager

#Region " Constructor "

    Private Sub New()

    End Sub

#End Region

#Region " Public Shared Functions "

    ''' <summary>
    ''' Gets a file in binary form from resources.
    ''' </summary>
    ''' <param name="path">Path to the file.</param>
    ''' <returns></returns>
    Public Shared Function GetFile(ByVal path As String) As Stream
      If path Is Nothing Then Throw New ArgumentException(NameOf(path))

      Dim file As Stream = ResourceCache.GetFile(path)

      If file Is Nothing Then
        ' On a cache miss the file is fetched from the server, and a successful fetch is written
        ' to disk.
        file = GetFileFromResourceServer(path)
      End If

      Return file
    End Function


#End Region

#Region " Private Shared Functions "

    ''' <summary>
    ''' Gets a file from the server.
    ''' </summary>
    Private Shared Function GetFileFromResourceServer(ByVal path As String) As Stream

      Dim file As MemoryStream = ResourceServer.GetFile(path)

      If file IsNot Nothing Then
        ' ToArray copies the content without moving the stream position, so the returned stream
        ' still reads from the start.
        ResourceCache.Cache(ResourcePath.ToDiskPath(path), file.ToArray)
      End If

      Return file
    End Function

#End Region

  End Class

End Namespace
