' Startup hook for plugins. It calls PluginsFile.Create first, then registers routes for every
' loaded assembly that carries PluginRoutes, and then builds the plugin script and style bundles.
' Bundling runs last, so it only sees plugins.js if it exists by that point.
Imports System.Web.Mvc
Imports System.Web.Routing
Imports System.Web.Optimization
Imports Sydatra.Client.Environment
Imports System.Reflection

Public Class PluginConfig

    Public Shared Sub Register(routes As RouteCollection, bundles As BundleCollection)
        PluginsFile.Create()
        IterateAssemblies(Of PluginRoutes)(
            func:=Sub(attr, asmb)
                      attr.Register(routes)
                  End Sub)
        PluginScriptBundles.Register(bundles)
    End Sub

    ''' <summary>
    ''' Assemblies without attribute T are skipped. func receives both the attribute instance and
    ''' the assembly it came from.
    ''' </summary>
    Private Shared Sub IterateAssemblies(Of T As Attribute)(func As Action(Of T, Assembly))
        For Each asm As Assembly In ClientEnvironment.Assemblies.All
            Dim attr As T = asm.GetCustomAttribute(Of T)
            If attr IsNot Nothing Then func.Invoke(attr, asm)
        Next
    End Sub

End Class
