Imports System.IO
Imports LorroZa.Services.Resources
Imports Sydatra.Client.Environment

' Provides helper functions for working with resource paths.
Namespace Resources

  ''' <summary>
  ''' Shared helpers only; the private constructor stops instances from being created.
  ''' </summary>
  Public NotInheritable Class ResourcePath

#Region " Constants "
    Public Const ROOT_DIRECTORY As String = "/resources" ' root under the working directory that contains resources.
#End Region

#Region " Private Variables "
    Private Shared _rootPath As String
    Private Shared _resourceService As IResourceService = New Services.Resources.ResourceServiceClient
#End Region

#Region " Constructor "
    Private Sub New()
    End Sub
#End Region

#Region " Properties "

    Public Shared ReadOnly Property RootPath As String
      Get
        ' The root is read from the working directory on first use and kept for the life of the
        ' process. If the working directory is not ready, this raises a rule violation.
        EnsureRootPath()
        Return _rootPath
      End Get
    End Property

    Public Shared ReadOnly Property ResourceDirectory As String
      Get
        ' Example: with root "C:\work", this gives "C:\work/resources".
        Return $"{RootPath}{ROOT_DIRECTORY}"
      End Get
    End Property

#End Region

#Region " Public Shared Functions "
    Public Shared Function Exists(ByVal path As String) As Boolean
      ' Only Nothing is rejected; an empty string passes through.
      If path Is Nothing Then Throw New ArgumentException(NameOf(path))
      Return File.Exists(ToDiskPath(path))
    End Function

    ' converts an HTTP path to its disk equivalent.
    Public Shared Function ToDiskPath(ByVal path As String) As String
      ' Example: with root "C:\work", "/images/a.png" becomes "C:\work\resources\images\a.png". A
      ' path that already starts with the root (case-sensitive) is returned unchanged, so a second
      ' call has no effect.
      Dim pathOnDisk As String = path

      ' make sure not already in disk format
      If Not path.StartsWith(RootPath) Then

        ' if starts with virtual directory, then make relative to root
        If pathOnDisk.StartsWith(ClientEnvironment.VirtualDirectory, StringComparison.InvariantCultureIgnoreCase) Then
          pathOnDisk = pathOnDisk.Substring(ClientEnvironment.VirtualDirectory.Length)
        End If

        ' if starts with resource path, then make relative to root
        If pathOnDisk.StartsWith(ROOT_DIRECTORY, StringComparison.InvariantCultureIgnoreCase) Then
          pathOnDisk = pathOnDisk.Substring(ROOT_DIRECTORY.Length)
        End If

        ' finally, add root to default to a standard disk path
        pathOnDisk = RootPath + ROOT_DIRECTORY + pathOnDisk

        ' finally, conver slashes (unix -> windows)
        pathOnDisk = pathOnDisk.Replace("/", "\")

      End If

      Return pathOnDisk
    End Function

    ' converts a disk path to its HTTP equivalent.
    Public Shared Function ToHttpPath(ByVal path As String) As String
      ' Both sides are lowercased so that matching the root ignores case.
      Dim pathInHttp As String = path.ToLower
      Dim rootPathInHttp As String = RootPath.ToLower.Replace("\", "/")

      pathInHttp = pathInHttp.Replace("\", "/") ' convert slashes for windows => unix http

      ' if starts with root, remove root to create relative virtual path
      If pathInHttp.StartsWith(rootPathInHttp, StringComparison.InvariantCultureIgnoreCase) Then
        pathInHttp = pathInHttp.Replace(rootPathInHttp, String.Empty)
      End If

      If pathInHttp.StartsWith(rootPathInHttp, StringComparison.InvariantCultureIgnoreCase) Then
        pathInHttp = pathInHttp.Replace(rootPathInHttp, String.Empty)
      End If

      Return pathInHttp
    End Function

    Public Shared Function IsProhibited(ByVal path As String) As Boolean
      ' True only for the working directory root itself, ignoring a trailing "/". ResourceCache
      ' uses this so that single-path invalidation never removes the root.
      Return RootPath.ToLower.TrimEnd("/") = path.ToLower.TrimEnd("/")
    End Function
#End Region

#Region " Private Shared Methods "
    Private Shared Sub EnsureRootPath()
      If _rootPath Is Nothing Then

        ' can't proceed without a working directory
        If ClientEnvironment.IsWorkingDirectoryReady Then
          _rootPath = ClientEnvironment.WorkingDirectory
        Else
          RuleViolationManager.Throw("Working Directory must be set in order to perform resource operations.")
        End If
      End If
    End Sub
#End Region

  End Class

End Namespace
