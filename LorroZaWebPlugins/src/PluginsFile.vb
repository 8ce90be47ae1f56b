' Writes a script that registers every plugin enumerated by the plugin environment with a
' client-side plugin manager, and declares the members a plugin file exposes for its source and
' transpiled forms.
Imports Sydatra.Client
Imports Newtonsoft.Json
Imports System.Text
Imports Sydatra.Services.Plugins
Public Class PluginsFile
    Public Shared Sub Create()
        Dim sb As New StringBuilder()

        PluginEnvironment.IteratePlugins(
            Sub(plugin)
                ' The anonymous type's property names become the JSON keys, so the client receives
                ' lowercase keys such as id and enabled.
                Dim js As String = JsonConvert.SerializeObject(New With {
                    .id = plugin.CustomID,
                    .name = plugin.Name,
                    .version = plugin.Version,
                    .icon = plugin.Icon,
                    .description = plugin.Description,
                    .enabled = plugin.IsEnabled
                })
                ' Each plugin adds one statement ending in CRLF, so enumerating no plugins
                ' produces an empty file.
                sb.AppendFormat("PDJS.Shared.Plugins.PluginManager.instance.addPlugin(new PDJS.Shared.Plugins.Plugin({0}));{1}", js, vbCrLf)
            End Sub)

        ' WriteAllText replaces any existing file content.
        System.IO.File.WriteAllText(PluginEnvironment.PhysicalPluginsFilePath, sb.ToString())
    End Sub
End Class

Public Interface IPluginFile
    ReadOnly Property Environment As PluginEnvironment
    ReadOnly Property Name As String
    ReadOnly Property Path As String
    ReadOnly Property Directory As String
    ReadOnly Property Exists As Boolean

    ReadOnly Property TranspiledName As String
    ReadOnly Property PhysicalTranspiledPath As String
    ReadOnly Property VirtualTranspiledPath As String
    ReadOnly Property TranspiledExists As Boolean

    Sub Process()
End Interface
