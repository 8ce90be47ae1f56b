Imports System.IO

Namespace Resources

  ''' <summary>
  ''' Local disk cache for resources under ResourcePath.ResourceDirectory. Every path goes through
  ''' ToDiskPath.
  ''' </summary>
  Public NotInheritable Class ResourceCache

#Region " Constructor "

    Private Sub New()

    End Sub

#End Region

#Region " Public Shared Functions "

    ''' <summary>
    ''' Gets a file from the system directory.
    ''' </summary>
    ''' <param name="path">Name of the file path.</param>
    ''' <returns></returns>
    Public Shared Function GetFile(ByVal path As String) As FileStream
      If path Is Nothing Then Throw New ArgumentException(NameOf(path))

      Dim file As FileStream = Nothing
      Dim diskPath As String = ResourcePath.ToDiskPath(path)

      ' Returns Nothing when the file is not cached, which tells ResourceManager to fetch it from
      ' the server.
      If System.IO.File.Exists(diskPath) Then
        ' The file is opened read-only, and the caller owns and must dispose the stream.
        file = System.IO.File.Open(diskPath, FileMode.Open, FileAccess.Read, FileShare.Read)
      End If

      Return file
    End Function

    ''' <summary>
    ''' Invalidates the resource cache.
    ''' </summary>
    Public Shared Sub Invalidate()
      If Directory.Exists(ResourcePath.ResourceDirectory) Then
        ' Deletes the whole cached tree recursively, so later requests fetch from the resource
        ' server again.
        Directory.Delete(ResourcePath.ResourceDirectory, True)
      End If
    End Sub

    ''' <summary>
    ''' Deletes the file or folder specified by the path from disk.
    ''' </summary>
    ''' <param name="path">Path of the file or folder to delete.</param>
    Public Shared Sub Invalidate(ByVal path As String)
      If path Is Nothing Then Throw New ArgumentException(NameOf(path))

      Dim diskPath As String = ResourcePath.ToDiskPath(path)

      ' The working directory root is never deleted through this path.
      If Not ResourcePath.IsProhibited(diskPath) Then

        If System.IO.File.Exists(diskPath) Then

          System.IO.File.Delete(diskPath)

        ElseIf Directory.Exists(diskPath) Then
          ' The folder is deleted recursively, with everything beneath it.
          Directory.Delete(diskPath, True)

        End If
      End If
    End Sub

    ''' <summary>
    ''' Caches the specified bytes to disk with the given path.
    ''' </summary>
    ''' <param name="path">Path of the resource to cache.</param>
    ''' <param name="bytes">Bytes to cache.</param>
    Public Shared Sub Cache(ByVal path As String, ByVal bytes As Byte())
      If path Is Nothing Then Throw New ArgumentException(NameOf(path))
      ' An empty array is allowed and produces a zero-length file.
      If bytes Is Nothing Then Throw New ArgumentException(NameOf(bytes))
      ' A disk path passed in comes back unchanged, so callers may pass either form.
      Dim diskPath As String = ResourcePath.ToDiskPath(path)

      ' invalidate first
      Invalidate(diskPath)

      ' Creates any missing parent folders so that the write below can succeed for nested paths.
      If Not Directory.Exists(System.IO.Path.GetDirectoryName(diskPath)) Then
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(diskPath))
      End If

      System.IO.File.WriteAllBytes(diskPath, bytes)

    End Sub

#End Region

  End Class

End Namespace
