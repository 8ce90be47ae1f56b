' Discovers, checks and registers server-side plugins at startup. InitPlugins first prepares
' plugin data, then walks the plugin assemblies in a stable order and creates each IPlugin type
' found. It rejects a plugin if the running platform version lies outside the plugin's declared
' range, and otherwise initializes it and adds it to the registry. The registry hash is updated
' once, after all plugins are registered.
Imports System.Reflection
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Plugins
Imports Sydatra.Logging
Imports Sydatra.Server
Imports LorroZa.Core.Plugins

Namespace Plugins

    ''' <summary>
    ''' Manages the registration of plugins.
    ''' </summary>
    Friend NotInheritable Class PluginManager

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of PluginManager)()

        ''' <summary>
        ''' Creates a new PluginManager instance.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes server-side plugin support.
        ''' </summary>
        Public Shared Sub InitPlugins(ByVal platform As Version)
            '   Prepare plugin data
            PluginData.Init()

            For Each asm As Assembly In GetAssemblies()
                If Log.IsDebugEnabled Then Log.DebugFormat("Scanning {0} ...", asm.GetName.Name)

                For Each t As Type In asm.GetTypes(Of IPlugin)
                    Dim plugin As IPlugin = CreatePlugin(t)

                    Dim min As Version = plugin.MinPlatform
                    Dim max As Version = plugin.MaxPlatform

                    ' The range is half-open, with min inclusive and max exclusive: for min 2.0
                    ' and max 3.0, platform 2.5 passes and 3.0 throws. The exception leaves
                    ' InitPlugins, so the plugins that follow are not registered.
                    If min IsNot Nothing AndAlso platform < min Then _
                        Throw New ServerException(String.Format("{0} requires platform version >= {1}.", plugin.Name, min))
                    If max IsNot Nothing AndAlso platform >= max Then _
                        Throw New ServerException(String.Format("{0} requires platform version < {1}.", plugin.Name, max))

                    ' Initialized before it is registered, so a plugin whose InitPlugin throws
                    ' never enters the registry.
                    plugin.InitPlugin()
                    PluginRegistry.Register(plugin)

                    If Log.IsDebugEnabled Then Log.DebugFormat("Registered {0} v{1} ({2})", plugin.GetType.Name, plugin.Version, plugin.CustomID)
                Next
            Next

            PluginRegistry.UpdateHash()

            If Log.IsDebugEnabled AndAlso Not PluginRegistry.GetPlugins.Any Then
                Log.Debug("No server-side plugins were registered.")
            End If
        End Sub

        ''' <summary>
        ''' Gets the assemblies containing server-side plugins.
        ''' </summary>
        Private Shared Function GetAssemblies() As IEnumerable(Of Assembly)
            ' Sorted by the attribute's Order, then by assembly name to break ties, so plugins
            ' register in the same order on every start.
            Return AssemblyLoader.List(Of PluginAssemblyAttribute)().OrderBy(Function(asm As Assembly) asm.GetCustomAttribute(Of PluginAssemblyAttribute)().Order).ThenBy(Function(asm As Assembly) asm.GetName().Name)
        End Function

        ''' <summary>
        ''' Creates a plugin instance for a specific type.
        ''' </summary>
        Private Shared Function CreatePlugin(ByVal pluginType As Type) As IPlugin
            ' True permits a non-public parameterless constructor, such as the Friend one on
            ' BuiltInPlugin.
            Return CType(Activator.CreateInstance(pluginType, True), IPlugin)
        End Function

    End Class

End Namespace
