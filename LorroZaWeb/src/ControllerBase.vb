Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization

''' <summary>
''' The common base of the Manage, Hub and Shared areas' controllers: each area gives the root of
''' its routes and the folder of its views; actions answer JSON through JsonNet.
''' </summary>
Public MustInherit Class ControllerBase
    Inherits Controller

    ''' <summary>The area's root URL, e.g. "~/Manage" (RouteHelper builds action URLs on it).</summary>
    Public MustOverride ReadOnly Property RouteRoot As String

    ''' <summary>The area's folder, e.g. "~/Areas/Manage/".</summary>
    Public MustOverride ReadOnly Property ViewNamePrefix As String

    Protected Function JsonNet(data As Object) As JsonNetResult
        Return JsonNetResult.GetResult(data)
    End Function

End Class
