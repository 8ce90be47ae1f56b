' Binds the application's physical root, which the current request's server maps from "~", and its
' virtual path with the leading slash removed, so "/app" becomes "app".
Imports Sydatra.Client.Environment
Imports System.Web

Namespace Environment

    Public Class RootDirectoryBinder : Inherits RootDirectoryBinding

        Protected Overrides Function Bind() As String
            Return HttpContext.Current.Server.MapPath("~")
        End Function

    End Class

    Public Class VirtualDirectoryBinder : Inherits VirtualDirectoryBinding

        Protected Overrides Function Bind() As String
            Return HttpRuntime.AppDomainAppVirtualPath.Remove(0, 1)
        End Function

    End Class

End Namespace
