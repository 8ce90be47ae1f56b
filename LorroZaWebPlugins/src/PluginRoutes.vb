' Assembly attribute that registers a plugin's MVC routes under the "Plugins/<id>/" URL prefix and
' the "Plugins_<id>_" name prefix. Register swaps in the application's route collection, then
' calls the overridable RegisterNamespaces and RegisterRoutes hooks in that order. The Namespaces
' list limits controller lookup for every route, and is captured when each route is mapped.
Imports System.Reflection
Imports System.Web.Mvc
Imports System.Web.Routing

<AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=False)>
Public Class PluginRoutes
    Inherits Attribute

    ''' <summary>
    ''' Without explicit namespaces, every distinct namespace of the types in the assembly that
    ''' defines this attribute's runtime type is used. A type outside any namespace adds a Nothing
    ''' entry.
    ''' </summary>
    Public Sub New(pluginID As String)
        _PluginID = pluginID
        _Namespaces = Me.GetDefaultNamespaces
    End Sub
    Public Sub New(pluginID As String, ParamArray namespaces As String())
        _PluginID = pluginID
        _Namespaces = New List(Of String)(namespaces)
    End Sub

    Private ReadOnly _PluginID As String
    Public ReadOnly Property PluginID() As String
        Get
            Return _PluginID
        End Get
    End Property
    ReadOnly Property Root As String
        Get
            Return "Plugins"
        End Get
    End Property
    ''' <summary>
    ''' Until Register runs, this is a private collection, so routes mapped earlier never reach the
    ''' application.
    ''' </summary>
    Private _Routes As New RouteCollection
    Private ReadOnly Property RegisteredRoutes As RouteCollection
        Get
            Return _Routes
        End Get
    End Property
    Private ReadOnly _Namespaces As New List(Of String)
    Protected ReadOnly Property Namespaces As List(Of String)
        Get
            Return _Namespaces
        End Get
    End Property

    ''' <summary>
    ''' Order matters: namespaces must be in place before RegisterRoutes, since each MapRoute copies
    ''' the list at that moment.
    ''' </summary>
    Public Sub Register(routes As RouteCollection)
        _Routes = routes
        RegisterNamespaces()
        RegisterRoutes()
    End Sub

    Public Overridable Sub RegisterNamespaces()

    End Sub
    ''' <summary>
    ''' For plugin "abc" this maps "Plugins/abc/{controller}/{action}/{id}" as
    ''' "Plugins_abc_Default", with Home/Index as the defaults.
    ''' </summary>
    Public Overridable Sub RegisterRoutes()
        MapRoute(name:="Default", url:="{controller}/{action}/{id}",
                  defaults:=New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional})
    End Sub

    Protected Sub MapRoute(name As String, url As String)
        ' Namespaces.ToArray takes a snapshot, so namespaces added after this call do not affect
        ' the route.
        RegisteredRoutes.MapRoute(name:=FormatRouteName(name), url:=FormatRouteURL(url), namespaces:=Namespaces.ToArray)
    End Sub
    Protected Sub MapRoute(name As String, url As String, defaults As Object)
        RegisteredRoutes.MapRoute(name:=FormatRouteName(name), url:=FormatRouteURL(url), defaults:=defaults, namespaces:=Namespaces.ToArray)
    End Sub
    Protected Sub MapRoute(name As String, url As String, defaults As Object, constraints As Object)
        RegisteredRoutes.MapRoute(name:=FormatRouteName(name), url:=FormatRouteURL(url), defaults:=defaults, constraints:=constraints, namespaces:=Namespaces.ToArray)
    End Sub

    ''' <summary>
    ''' Prefixing with the plugin id keeps route names unique across plugins that each use
    ''' "Default".
    ''' </summary>
    Private Function FormatRouteName(name As String) As String
        Return $"{ Me.Root }_{ Me.PluginID }_{ name }"
    End Function
    Private Function FormatRouteURL(url As String) As String
        Return $"{ Me.Root }/{ Me.PluginID }/{ url }"
    End Function

    Function GetDefaultNamespaces() As List(Of String)
        Return Me.GetType().Assembly.GetTypes().Select(Function(t) t.Namespace).Distinct().ToList()
    End Function

End Class
