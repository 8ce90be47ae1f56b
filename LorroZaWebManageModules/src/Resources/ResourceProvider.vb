Imports System.Web
Imports System.Web.Caching
Imports System.Web.Hosting
Imports System.Web.Mvc
Imports System.Web.Routing

Namespace Resources

  ''' <summary>
  ''' Allows resources to be loaded at runtime from the DB or disk.
  ''' </summary>
  Public Class ResourceProvider
    Inherits VirtualPathProvider

#Region " Properties "

    ''' <summary>
    ''' Gets the virtual root on Disk or the URL.
    ''' </summary>
    Public Shared ReadOnly Property VirtualRoot As String
      Get
        ' The URL prefix served from resources. The ignored route and IsPathVirtual both build on
        ' it.
        Return "resources"
      End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Starts and configures the <see cref="ResourceProvider"></see>.
    ''' </summary>
    Public Sub Start()
      ' Keeps MVC routing from claiming "resources/..." requests, so they fall through to this
      ' provider. The provider itself is not registered here.
      RouteTable.Routes.IgnoreRoute(VirtualRoot & "/{*pathInfo}")

    End Sub

    ''' <summary>
    ''' Gets whether or not the specified path is a directory.
    ''' </summary>
    Public Overrides Function DirectoryExists(ByVal virtualDir As String) As Boolean
      If (IsPathVirtual(virtualDir)) Then
        ' Every directory under the root is reported as existing without being checked.
        Return True
      End If

      Return Previous.DirectoryExists(virtualDir)
    End Function

    ''' <summary>
    ''' Gets whether or not the specified path is to a file.
    ''' </summary>
    Public Overrides Function FileExists(ByVal virtualPath As String) As Boolean
      If (IsPathVirtual(virtualPath)) Then
        ' Every file under the root is reported as existing; a file that is not found shows up as
        ' a 404 from ResourceVirtualFile.Open.
        Return True
      End If

      Return Previous.FileExists(virtualPath)
    End Function

    ''' <summary>
    ''' Gets a file from the virtual file system.
    ''' </summary>
    Public Overrides Function GetFile(ByVal virtualPath As String) As VirtualFile
      If IsPathVirtual(virtualPath) Then
        Return New ResourceVirtualFile(virtualPath)
      Else
        ' Paths outside the root are handed to the next provider in the chain.
        Return Previous.GetFile(virtualPath)
      End If
    End Function

    ''' <summary>
    ''' Gets the cache dependency, preventing caching when called in a virtual path.
    ''' </summary>
    Public Overrides Function GetCacheDependency(ByVal virtualPath As String, ByVal virtualPathDependencies As IEnumerable, ByVal utcStart As DateTime) As CacheDependency
      If (IsPathVirtual(virtualPath)) Then
        ' No dependency is tracked for resource paths, so ASP.NET has no file change to watch for
        ' them.
        Return Nothing
      End If

      Return Previous.GetCacheDependency(virtualPath, virtualPathDependencies, utcStart)
    End Function

    ''' <summary>
    ''' Gets a hash of the specified resource.
    ''' </summary>
    Public Overrides Function GetFileHash(ByVal virtualPath As String, ByVal virtualPathDependencies As IEnumerable) As String
      If (IsPathVirtual(virtualPath)) Then
        ' There is no hash for resource paths, so their content is never compared by hash.
        Return Nothing
      End If

      Return Previous.GetFileHash(virtualPath, virtualPathDependencies)
    End Function

#End Region

#Region " Public Funcitons "

    ''' <summary>
    ''' Gets whether or not the specified path is a virtual path managed by the <see cref="ResourceProvider"/>.
    ''' </summary>
    Public Function IsPathVirtual(ByVal path As String) As Boolean
      ' Example: in application "/app", "/app/resources/x.css" maps to "~/resources/x.css", which
      ' gives True. The prefix is matched without a trailing slash.
      Return VirtualPathUtility.ToAppRelative(path).StartsWith("~/" & VirtualRoot, StringComparison.InvariantCultureIgnoreCase)
    End Function

#End Region

  End Class

End Namespace
