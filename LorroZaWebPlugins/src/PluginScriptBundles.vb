' Builds the shared plugin bundles "~/plugins/js" and "~/plugins/css". The script bundle starts
' with plugins.js when it exists, then adds every .js file under each plugin's folder. The style
' bundle adds every .css file under each plugin's folder, or an empty styles.css when no plugin
' has any. Both bundles walk the plugin list loaded once by PluginEnvironment, and both create any
' missing plugin folder along the way.
Imports System.IO
Imports System.Web.Optimization
Imports Sydatra.Client.Environment
Imports Sydatra.Client.Web.Bundling
Imports Sydatra.Services.Plugins

Public Class PluginScriptBundles
    Inherits Attribute

    Public Shared Sub Register(bundles As BundleCollection)
        RegisterJs(bundlePath:="~/plugins/js", bundles:=bundles)
        RegisterCss(bundlePath:="~/plugins/css", bundles:=bundles)
    End Sub

#Region " Javascript "

    Private Shared Sub RegisterJs(bundlePath As String, bundles As BundleCollection)
        Dim pluginEnv As PluginEnvironment
        Dim bundle As New Bundle(bundlePath)
        ' plugins.js is included before any plugin script, ahead of the orderer set below.
        If PluginEnvironment.PluginsFileExists Then bundle.Include(virtualPath:=PluginEnvironment.VirtualPluginsFilePath)
        PluginEnvironment.IteratePlugins(func:=Sub(plugin)
                                                  pluginEnv = New PluginEnvironment(plugin.CustomID)
                                                  ' Creating the folder first means the Exists check
                                                  ' below only fails if creation failed, and an empty
                                                  ' folder adds nothing.
                                                  pluginEnv.CreatePluginDirectory()
                                                  If Directory.Exists(path:=pluginEnv.PhysicalPluginDirectoryPath) Then bundle.IncludeDirectory(directoryVirtualPath:=pluginEnv.VirtualPluginDirectoryPath, searchPattern:="*.js", searchSubdirectories:=True)
                                              End Sub)
        bundle.Orderer = New TopologicalSortOrderer
        bundles.Add(bundle)
    End Sub

#End Region

#Region " CSS "

    ''' <summary>
    ''' foundCssFiles is set inside the lambda, so its value is final only after IteratePlugins
    ''' returns.
    ''' </summary>
    Private Shared Sub RegisterCss(bundlePath As String, bundles As BundleCollection)
        Dim pluginEnv As PluginEnvironment
        Dim bundle As New Bundle(bundlePath)
        Dim foundCssFiles As Boolean = False
        PluginEnvironment.IteratePlugins(func:=Sub(plugin)
                                                  pluginEnv = New PluginEnvironment(plugin.CustomID)
                                                  pluginEnv.CreatePluginDirectory()
                                                  If Directory.Exists(path:=pluginEnv.PhysicalPluginDirectoryPath) Then bundle.IncludeDirectory(directoryVirtualPath:=pluginEnv.VirtualPluginDirectoryPath, searchPattern:="*.css", searchSubdirectories:=True)
                                                  ' Searches subfolders as well, matching the
                                                  ' recursive IncludeDirectory above.
                                                  If HasCssFiles(environment:=pluginEnv) Then foundCssFiles = True
                                              End Sub)
        bundle.Orderer = New TopologicalSortOrderer
        ' The fallback keeps the CSS bundle from ending up with no files. Its physical and virtual
        ' paths are built by hand, to match the delimiters PluginEnvironment uses.
        If Not foundCssFiles Then
            Dim physicalPath As String = $"{ PluginEnvironment.PhysicalPluginsDirectoryPath }\styles.css"
            Dim virtualPath As String = $"{ PluginEnvironment.VirtualPluginsDirectoryPath }/styles.css"

            ' Creating the empty file requires the plugins directory to exist. The Using block
            ' closes the new file right away.
            If Not File.Exists(physicalPath) Then
                Using File.Create(physicalPath)
                End Using
            End If
            bundle.Include(virtualPath:=virtualPath)
        End If
        bundles.Add(bundle)
    End Sub

    ''' <summary>
    ''' Returns True only if at least one .css file exists anywhere under the plugin's folder.
    ''' </summary>
    Private Shared Function HasCssFiles(environment As PluginEnvironment) As Boolean
        Return Directory.Exists(path:=environment.PhysicalPluginDirectoryPath) AndAlso Directory.GetFiles(path:=environment.PhysicalPluginDirectoryPath, searchPattern:="*.css", searchOption:=SearchOption.AllDirectories).Count > 0
    End Function

#End Region

End Class
