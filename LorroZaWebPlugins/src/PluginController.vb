' Base MVC controller for plugins. It redirects "~/" view paths into the plugin's own views folder
' and returns JSON through JsonNetResult.
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization

Public Class PluginController
    Inherits Controller

#Region "Methods"

    Protected Overloads Overrides Function View(viewName As String, masterName As String, model As Object) As ViewResult
        Return MyBase.View(PrefixPath(viewName), masterName, model)
    End Function

    ''' <summary>
    ''' Example: "~/Home/Index.cshtml" becomes
    ''' "~/plugins/&lt;Plugin.ID&gt;/views/Home/Index.cshtml". Empty or whitespace paths, paths
    ''' starting with "~/Areas/" (case-insensitive), and plain view names with no "~/" stay
    ''' unchanged.
    ''' </summary>
    Protected Function PrefixPath(path As String) As String
        Dim prefixedPath As String = path
        ' Replace rewrites every "~/" in the path, not only the leading one.
        If Not String.IsNullOrWhiteSpace(path) AndAlso Not path.StartsWith("~/Areas/", StringComparison.CurrentCultureIgnoreCase) Then prefixedPath = path.Replace("~/", $"~/plugins/{ Plugin.ID }/views/")
        Return prefixedPath
    End Function

    Protected Function JsonNet(data As Object) As JsonNetResult
        Return New JsonNetResult With {.Data = data}
    End Function

#End Region

End Class
