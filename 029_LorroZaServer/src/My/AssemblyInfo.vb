Imports Sydatra.Core.Licensing
Imports Sydatra.Services

' ServiceManager.InitServices registers the services (IServiceHost types) of the assemblies marked
' as server service assemblies; ProductRegistry and ComplianceValidator take the platform product
' and the licence validators from the licence assemblies.
<Assembly: ServiceAssembly(Server:=True)>
<Assembly: LicenseAssembly()>
