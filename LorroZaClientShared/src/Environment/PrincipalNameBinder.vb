' Binds two values from the hosting ASP.NET runtime: the bin directory from HttpRuntime, and the
' identity name of the current request's user, which needs a live HttpContext.
Imports Sydatra.Client.Environment
Imports System.Web

Namespace Environment

    Public Class BinDirectoryBinder : Inherits BinDirectoryBinding

        Protected Overrides Function Bind() As String
            Return HttpRuntime.BinDirectory
        End Function


    End Class

    Public Class PrincipalNameBinder : Inherits PrincipalNameBinding

        Protected Overrides Function Bind() As String
            Return HttpContext.Current.User.Identity.Name
        End Function

    End Class

End Namespace
