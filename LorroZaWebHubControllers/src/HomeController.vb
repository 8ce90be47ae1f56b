Imports System.Web.Mvc
Imports Sydatra.Client.Environment

Public Class HomeController
    Inherits HubAreaController

    Function Index() As ActionResult
        Dim result As ActionResult

        ' The action redirects when the URL does not use the root, or when the lowercased path
        ' starts with the rooted prefix plus "/home/index"; for example "<prefix>/Home/Index" is
        ' sent to /<virtual directory>/<root name>/home.
        Dim shouldRedirect = (Not UrlUsesRoot OrElse Request.Url.AbsolutePath.ToLower.StartsWith($"{RootedPrefix}/home/index"))

        Try
            If (shouldRedirect) Then
                result = Redirect($"/{ClientEnvironment.VirtualDirectory}/{RootName}/home")
            Else
                Dim model As New LorroZa.Models.Home
                result = View("~/Views/Home/Index.vbhtml", model)
            End If

        Catch ex As Exception
            Dim model As New LorroZa.Models.Home
            result = View("~/Views/Home/Index.vbhtml", model)
        End Try

        Return result
    End Function

End Class
