' Boots the web application and hooks its per-session and per-request events. Application_Start
' runs in a fixed sequence: back-end services and error logging, then client environment bindings,
' then MVC registrations (areas, filters, plugins, routes, bundles, binders, editor modules), then
' mappings, feature sets, the resource path provider and the maintenance timer. Session_Start logs
' the user in through the authenticator chosen at OWIN start-up when that authenticator asks for
' it, then reports the server's URL to the setting service once per application domain. Each
' finished request is handed to HandleTransaction.EndRequest.
Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Optimization
Imports System.Web.Routing
Imports System.Web.Hosting
Imports Sydatra.Client
Imports Sydatra.Client.Environment
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web
Imports LorroZa.Client.Shared.Authentication
Imports LorroZa.Client.Shared.Environment
Imports LorroZa.Client.Shared.Web
Imports LorroZa.Server
Imports LorroZa.Web.Plugins
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services.Settings
Imports LorroZa.Web.Shared.Modules.Resources

Namespace LorroZa
    Public Class MvcApplication : Inherits System.Web.HttpApplication
        Public Sub Application_Start()
            'Initialize Core
            InitServices()
            InitClientEnvironment()

            'Initialize UI
            InitUI()

            Mapping.RegisterAll()
            FeatureSetRegistrar.RegisterAll()

            RegisterResourcesVirtualPathProvider()

            MaintenanceTimer.Current.Start()

            'Make sure to remove the X-AspNetMvcVersion
            MvcHandler.DisableMvcResponseHeader = True
        End Sub

        Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
            If Authenticator.Current.RequiresLoginOnSessionStart() Then
                Authenticator.Current.Login(New AuthenticatorCredentials With {
                .UserName = GetCurrentUserName()
            })
            End If

            SetRequestURL(HttpContext.Current.Request)
        End Sub

        Public Sub Application_EndRequest(ByVal sender As Object, ByVal e As EventArgs)
            ' The request's data session is ended here when its action never ran (HandleTransaction).
            Sydatra.Client.Web.Filters.HandleTransaction.EndRequest(New HttpContextWrapper(Context))
        End Sub

        Private Shared Function GetCurrentUserName() As String
            ' Each ?. stops at a missing link, so an absent context, user or identity yields
            ' Nothing instead of throwing.
            Return HttpContext.Current?.User?.Identity?.Name
        End Function

        Private Shared Sub InitServices()
            ' UserNameFunc is a delegate, so the name is read on each call from that call's
            ' request rather than fixed at start-up.
            ServerManager.Init(New ServerManager.Configuration With {
                .AppPath = HttpContext.Current.Server.MapPath("~"),
                .BinPath = HttpRuntime.BinDirectory,
                .VirtualPath = HttpRuntime.AppDomainAppVirtualPath,
                .UserNameFunc = AddressOf GetCurrentUserName
            })

            ' Registers EventLogger.LogEvent with ErrorLogger as its event logging callback.
            ErrorLogger.SetEventLogger(AddressOf EventLogger.LogEvent)
        End Sub

        Private Shared Sub InitUI()
            'standard registrations
            AreaRegistration.RegisterAllAreas()

            'app specific registrations
            FilterConfig.RegisterGlobalFilters(GlobalFilters.Filters)

            ' Plugins register before RouteConfig, so any routes they add sit earlier in the table
            ' and win first-match routing over the app's own routes.
            PluginConfig.Register(RouteTable.Routes, BundleTable.Bundles)

            RouteConfig.RegisterRoutes(RouteTable.Routes)
            BundleConfig.RegisterBundles(BundleTable.Bundles)
            BinderConfig.RegisterBinders()

            ' The Global. prefix anchors the name at the root namespace, so it is not resolved
            ' relative to the enclosing LorroZa namespace.
            Global.LorroZa.Web.UI.FeatureSets.Modules.EditorModules.RegisterDefaultModules()
        End Sub

        Private Shared Sub InitClientEnvironment()
            Dim package As New BindingPackage

            With package
                .Context.AddBinding(New PrincipalNameBinder)
                .Context.AddBinding(New LorroZa.Client.Shared.UserBinder)

                .Globals.AddBinding(New ApplicationIdBinder)
                .Globals.AddBinding(New ApplicationNameBinder)
                .Globals.AddBinding(New ApplicationUrlBinder)
                .Globals.AddBinding(New AuthenticationModeBinder)
                .Globals.AddBinding(New BinDirectoryBinder)
                .Globals.AddBinding(New PluginsHashBinder)
                .Globals.AddBinding(New RootDirectoryBinder)
                .Globals.AddBinding(New StorageDirectoryBinder)
                .Globals.AddBinding(New WorkingDirectoryBinder)
                .Globals.AddBinding(New UploadsDirectoryBinder)
                .Globals.AddBinding(New VirtualDirectoryBinder)
                .Globals.AddBinding(New EntityTemplateIdBinder)
                .Globals.AddBinding(New RegistrationModeBinder)
            End With

            ' A lambda is passed instead of the Items collection itself, so each read resolves to
            ' the request running at that moment.
            Sydatra.Client.Environment.ClientEnvironment.Initialize(Function() HttpContext.Current.Items, package)
        End Sub

        Private Sub RegisterResourcesVirtualPathProvider()
            ' The provider is started before registration, so it is already running when the
            ' hosting environment first resolves a path through it.
            Dim provider = New ResourceProvider
            provider.Start()
            HostingEnvironment.RegisterVirtualPathProvider(provider)
        End Sub

        Private Shared Sub SetRequestURL(ByVal req As HttpRequest)
            ' Static locals in a Shared method exist once per application domain and are shared by
            ' every session.
            Static cached As Boolean = False
            Static lockObj As New Object

            ' Double-checked lock: the outer test skips locking once the URL has been sent, and
            ' the inner test stops concurrent first sessions from each calling the service.
            If cached Then Exit Sub

            SyncLock lockObj
                If cached Then Exit Sub

                With CType(New SettingServiceClient(), ISettingService)
                    ' The server's own address and port, not the Host header, which the client chooses.
                    .SetRequestURL(New UriBuilder(req.Url.Scheme, req.ServerVariables("LOCAL_ADDR"), CInt(req.ServerVariables("SERVER_PORT")), req.ApplicationPath).Uri.ToString())
                End With

                ' The flag is set only after the service call returns, so if the call throws, the
                ' next session tries again.
                cached = True
            End SyncLock
        End Sub
    End Class
End Namespace
