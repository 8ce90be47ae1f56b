Imports Sydatra.Core.Licensing
Imports Sydatra.Services

' ServiceManager.InitServices registers the services (IServiceHost types) of the assemblies marked
' as server service assemblies; ProductRegistry and ComplianceValidator take the platform product
' and the licence validators from the licence assemblies.
<Assembly: ServiceAssembly(Server:=True)>
<Assembly: LicenseAssembly()>
' PluginManager.InitPlugins registers the plugins (IPlugin types) of the plugin assemblies: this one holds the built-in plugin.
<Assembly: Sydatra.Core.Plugins.PluginAssembly()>
