' Finds every concrete ModulePlugin type in the client environment's assemblies and creates one
' instance of each. Each call makes new instances, so plugin constructors and script registration
' run again every time.
Imports Sydatra.Client.Environment

Public Class ModulePluginManager
    Public Shared Function GetModules() As List(Of ModulePlugin)
        Dim modules As New List(Of ModulePlugin)
        Dim module_inst As ModulePlugin = Nothing
        For Each module_type In ClientEnvironment.Assemblies.GetTypes(Of ModulePlugin)()
            If module_type.IsAbstract = False Then
                module_inst = DirectCast(Activator.CreateInstance(module_type), ModulePlugin)
                modules.Add(module_inst)
            End If
        Next

        Return modules
    End Function

    Public Shared Function GetScriptDictionary() As Dictionary(Of String, Dictionary(Of String, ManageModuleScript))
        Dim res As New Dictionary(Of String, Dictionary(Of String, ManageModuleScript))
        Dim plugins = ModulePluginManager.GetModules()
        For Each plugin In plugins
            ' The first plugin with a given PluginID is kept, and later ones with the same id are
            ' dropped.
            If res.ContainsKey(plugin.PluginID) = False Then
                res.Add(plugin.PluginID, plugin.ModuleScripts.ToDictionary())
            End If
        Next

        Return res
    End Function

End Class
