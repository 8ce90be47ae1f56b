' Serves files under the resources virtual root. The request path is mapped to a resource path and
' opened through ResourceManager, then the response status and cache expiry are set according to
' whether the file was found.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Hosting
Imports LorroZa.Client.Shared

Namespace Resources

  Public Class ResourceVirtualFile
    Inherits VirtualFile

#Region " Constructor "

    Public Sub New(ByVal virtualPath As String)
      MyBase.New(virtualPath)
    End Sub

#End Region

#Region " Public Methods "

    Public Overrides Function Open() As Stream
      Dim stream As Stream = Nothing

      ' ConvertToResourcesPath runs first so that ResourceManager receives a path relative to the
      ' resources root rather than the full request URL.
      stream = ResourceManager.GetFile(ConvertToResourcesPath(VirtualPath))

      If stream IsNot Nothing Then
        SetHttpHeaders(False)

      Else
        ' A miss still returns an empty stream, so the caller gets a 404 with no body instead of a
        ' null stream.
        SetHttpHeaders(True)
        stream = New MemoryStream

      End If

      Return stream
    End Function

#End Region

#Region " Private Methods "

    Private Sub SetHttpHeaders(ByVal is404 As Boolean)
      If is404 Then
        HttpContext.Current.Response.StatusCode = HttpStatusCode.NotFound ' (404) 
      Else
        ' In maintenance mode responses expire at once; otherwise clients may reuse them for four
        ' hours.
        If MaintenanceSettings.Current.IsOn Then
          HttpContext.Current.Response.Cache.SetExpires(Date.Now)
        Else
          HttpContext.Current.Response.Cache.SetExpires(Date.Now.AddHours(4))
        End If
      End If

    End Sub

    Private Function ConvertToResourcesPath(ByVal virtualPath As String) As String
      Dim httpPath As String = virtualPath.ToLower
      ' For example, with virtual directory "App" this is "/app/resources", so
      ' "/App/Resources/img/a.png" becomes "/img/a.png".
      Dim rootVirtualPath As String = "/" & Sydatra.Client.Environment.ClientEnvironment.VirtualDirectory.ToLower & "/" & ResourceProvider.VirtualRoot.ToLower

      ' if starts with root, strip off the root and leave the rest
      If httpPath.StartsWith(rootVirtualPath) Then
        httpPath = httpPath.Replace(rootVirtualPath, String.Empty)
      End If

      Return httpPath

    End Function

#End Region

  End Class

End Namespace
