Imports Sydatra.Core
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Services

Imports System.Reflection

''' <summary>
''' Initilizes server hosted services
''' </summary>
Public NotInheritable Class ServiceManager

  Private Const WCF As Boolean = False

#Region " Declarations "

  Private Shared ReadOnly Log As Logging.ILog = Logging.LogManager.GetLogger(Of ServiceManager)()

#End Region

#Region " Methods "

  ''' <summary>
  ''' Load and initilize server assembly services
  ''' </summary>
  Public Shared Sub InitServices()
    ' Assemblies are processed one at a time, so a failure stops all later assemblies.
    For Each asm In GetServerAssemblies()
      InitServices(asm)
    Next
  End Sub

  ''' <summary>
  ''' Load all server assemblies 
  ''' </summary>
  Private Shared Function GetServerAssemblies() As IEnumerable(Of Assembly)
    ' Keeps only server assemblies, sorted by ascending Order. OrderBy is stable, so equal Order
    ' values keep the listing order.
    Return AssemblyLoader.List(Of ServiceAssemblyAttribute).Where(
      Function(asm)
        Return asm.GetCustomAttribute(Of ServiceAssemblyAttribute).Server
      End Function).OrderBy(
      Function(asm)
        Return asm.GetCustomAttribute(Of ServiceAssemblyAttribute).Order
      End Function)
  End Function

  ''' <summary>
  ''' Initilize services in an assembly
  ''' </summary>
  Private Shared Sub InitServices(asm As Assembly)
    If Log.IsDebugEnabled Then
      Log.DebugFormat("Scanning {0} ...", asm.GetName().Name)
    End If
    ' A host is registered only after its InitService returns; an exception here leaves it and
    ' all later hosts unregistered.
    For Each hostType In asm.GetTypes(Of IServiceHost)()
      Dim host = InitService(hostType)
      ServiceLocator.RegisterService(host.Contract, hostType)
      If Log.IsDebugEnabled Then
        Log.DebugFormat("Registered {0}", host.Contract.FullName)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Initilize a service 
  ''' </summary>
  Private Shared Function InitService(hostType As Type) As IServiceHost
    ' True lets a non-public parameterless constructor be used.
    Dim host = CType(Activator.CreateInstance(hostType, True), IServiceHost) 'Wont intercept non-public ctors!
    host.InitService()
    Return host
  End Function

#End Region

End Class
