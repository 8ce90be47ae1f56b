' Keeps one NHibernate session factory for the whole process and tracks a "current" session for
' the running context. InitFactory builds the configuration from code defaults, mapping assemblies
' and audit listeners, then builds the factory and reads back the command timeout. Every session
' method goes through the shared factory, so InitFactory must run first. Current-session calls are
' routed two ways: while TaskContext.IsActive they use a thread-static field, otherwise
' NHibernate's CurrentSessionContext. BindSession opens and binds a session, and UnbindSession
' detaches it, raises UnBind and then closes it.
Imports NHibernate
Imports NHibernate.Context
Imports NHibernate.Cfg
Imports NHibernate.Util
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Tasks

''' <summary>
''' Session Manager that handles session lifetime.
''' </summary>
Public NotInheritable Class SessionManager

#Region "Fields and Properties"

    ''' <summary>
    ''' Shared by all threads; InitFactory sets it and CloseFactory clears it.
    ''' </summary>
    Private Shared Factory As ISessionFactory
    ''' <summary>
    ''' Command timeout in seconds, read from the final configuration properties when the factory is
    ''' built.
    ''' </summary>
    Private Shared Timeout As Integer

    Private Const IsDebug As Boolean = False
    Private Shared ReadOnly Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(SessionManager))

    ''' <summary>
    ''' Each thread has its own copy, used only while TaskContext.IsActive, so task sessions bypass
    ''' NHibernate's session context entirely.
    ''' </summary>
    <ThreadStatic>
    Private Shared TaskSession As ISession

    Public Delegate Sub UnBindEventHandler(session As ISession)
    ''' <summary>
    ''' Raised with the unbound session before CloseSession runs, so handlers still get an open
    ''' session.
    ''' </summary>
    Public Shared Event UnBind As UnBindEventHandler

#End Region

#Region "Constructors"

    Private Sub New()
    End Sub

#End Region

#Region "SessionFactory"

    ''' <summary>
    ''' Init Session Factory
    ''' </summary>
    Public Shared Sub InitFactory(Optional constr As String = Nothing)
        ' Repeat calls return here, so a connection string passed after the first initialization
        ' has no effect.
        If Factory IsNot Nothing Then
            If Log.IsDebugEnabled Then Log.Debug("Session Factory already initialized.")
            Return
        End If

        If Log.IsDebugEnabled Then
            Log.Debug("Session Factory initializing ...")
            Log.DebugFormat("NHibernate Version {0}", NHibernate.Cfg.Environment.Version)
        End If

        If AppSettings.GetBoolean("NHibernate.Profiler", False) Then
            HibernatingRhinos.Profiler.Appender.NHibernate.NHibernateProfiler.Initialize()
        End If

        Dim st = Stopwatch.StartNew()

        ' Configuration
        Dim cfg As Configuration = GetConfiguration(constr)

        ' Mappings and audit listeners are registered before Configure(); Configure() then applies
        ' its loaded settings on top of the code defaults from GetConfiguration.
        RegisterMappingAssemblies(cfg)
        AuditEngine.AddListeners(cfg)

        cfg = cfg.Configure()
        If Log.IsDebugEnabled Then
            For Each k In cfg.Properties.Keys.OrderBy(Function(s) s.ToLower)
                Log.DebugFormat("{0} = [{1}]", k, cfg.Properties(k))
            Next
        End If

        ' Session Factory
        Factory = cfg.BuildSessionFactory()
        ' Read from the built properties so a configured command_timeout takes effect; "60" gives
        ' 60, and a missing key gives 120.
        Timeout = PropertiesHelper.GetInt32(NHibernate.Cfg.Environment.CommandTimeout, cfg.Properties, 120)

        If Log.IsDebugEnabled Then Log.DebugFormat("Session Factory initialized. ({0:n0} ms)", st.ElapsedMilliseconds)
    End Sub

    ''' <summary>
    ''' Close Session Factory
    ''' </summary>
    Public Shared Sub CloseFactory()
        If Factory Is Nothing Then Return

        Factory.Close()
        Factory = Nothing

        If AppSettings.GetBoolean("NHibernate.Profiler", False) Then
            HibernatingRhinos.Profiler.Appender.ProfilerInfrastructure.FlushAllMessages()
            HibernatingRhinos.Profiler.Appender.NHibernate.NHibernateProfiler.Shutdown()
        End If

        If Log.IsDebugEnabled Then Log.Debug("Session Factory closed.")
    End Sub

    ''' <summary>
    ''' Get Session Factory
    ''' </summary>
    ''' <returns>Session Factory</returns>
    Public Shared Function GetFactory() As ISessionFactory
        Return Factory
    End Function

    ''' <summary>
    ''' Get the command timeout.
    ''' </summary>
    ''' <returns>The command timeout in seconds.</returns>
    Public Shared Function GetCommandTimeout() As Integer
        Return Timeout
    End Function

    ''' <summary>
    ''' Empties the second-level cache: the query cache first, then each collection role, then each
    ''' entity name. Does nothing before InitFactory.
    ''' </summary>
    Public Shared Sub ClearCache()
        If Factory Is Nothing Then Return

        Factory.EvictQueries()

        For Each k In Factory.GetAllCollectionMetadata().Keys
            Factory.EvictCollection(k)
        Next

        For Each k As String In Factory.GetAllClassMetadata().Keys
            Factory.EvictEntity(k)
        Next
    End Sub

#End Region

#Region "Sessions"

    ''' <summary>
    ''' Opens a new session.
    ''' </summary>
    ''' <returns>The Session.</returns>
    Public Shared Function OpenSession() As ISession
        ' The session is not bound to any context; the caller owns it and should release it with
        ' CloseSession.
        Return GetFactory().OpenSession()
    End Function

    ''' <summary>
    ''' Closes a session. Rollbacks open transactions.
    ''' </summary>
    ''' <param name="session">The session.</param>
    Public Shared Sub CloseSession(session As ISession)
        If session Is Nothing OrElse Not session.IsOpen Then Return

        ' An open transaction is rolled back so uncommitted work is discarded; a failed rollback
        ' is logged and swallowed so the session still closes.
        If session.Transaction.IsActive Then
            Try
                session.Transaction.Rollback()
                If Log.IsDebugEnabled Then Log.Warn("Rollback!")
            Catch ex As Exception
                If Log.IsDebugEnabled Then Log.Warn("Rollback failed!", ex)
            End Try
        End If

        session.Close()

        If Log.IsDebugEnabled Then Log.Debug("Session closed.")
    End Sub

#End Region

#Region "Get Current Session"

    ''' <summary>
    ''' Get the Current Session. Anyway.
    ''' </summary>
    ''' <returns>Current Session.</returns>
    Public Shared Function GetCurrentSession() As ISession
        ' Must follow the same routing as BindSession; in a task this returns Nothing until a task
        ' session has been bound.
        If TaskContext.IsActive Then
            Return TaskSession
        Else
            Return GetFactory().GetCurrentSession()
        End If
    End Function

    ''' <summary>
    ''' Is there any Current Session?
    ''' </summary>
    ''' <returns>True if there is a Current Session.</returns>
    Public Shared Function HasCurrentSession() As Boolean
        If TaskContext.IsActive Then
            Return TaskSession IsNot Nothing
        Else
            Return CurrentSessionContext.HasBind(GetFactory())
        End If
    End Function

#End Region

#Region "Bind, Rebind, Unbind"

    ''' <summary>
    ''' Open a new Current Session.
    ''' </summary>
    Public Shared Sub BindSession()
        If TaskContext.IsActive Then
            ' Replaces any earlier task session without closing it, which is why RebindSession
            ' unbinds first.
            TaskSession = OpenSession()
            If Log.IsDebugEnabled Then Log.Debug("Task Session bound.")
        Else
            CurrentSessionContext.Bind(OpenSession())
            If Log.IsDebugEnabled Then Log.Debug("Session bound.")
        End If
    End Sub

    ''' <summary>
    ''' Unbind current session.
    ''' </summary>
    Public Shared Sub UnbindSession()
        ' Both branches leave Nothing when no session was bound, which skips the event and the
        ' close, so a second call does nothing.
        Dim session As ISession = Nothing
        If TaskContext.IsActive Then
            session = TaskSession
            TaskSession = Nothing
            If Log.IsDebugEnabled AndAlso session IsNot Nothing Then Log.Debug("Task Session unbound.")
        Else
            session = CurrentSessionContext.Unbind(GetFactory())
            If Log.IsDebugEnabled AndAlso session IsNot Nothing Then Log.Debug("Session unbound.")
        End If

        If session IsNot Nothing Then
            RaiseEvent UnBind(session)
            CloseSession(session)
        End If
    End Sub

    ''' <summary>
    ''' Rebind
    ''' </summary>
    Public Shared Sub RebindSession()
        ' Unbinding first closes the old session and rolls back its open transaction before a
        ' fresh session is bound.
        UnbindSession()
        BindSession()
    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' Builds the code defaults; the connection string is only set when non-blank, so otherwise it
    ''' must come from the loaded configuration.
    ''' </summary>
    Private Shared Function GetConfiguration(conStr As String) As Configuration
        Dim cfg = New Configuration()

        If Not String.IsNullOrWhiteSpace(conStr) Then
            cfg.SetProperty("connection.connection_string", conStr)
        End If

        cfg.SetProperty("cache.provider_class", GetType(NHibernate.Caches.SysCache.SysCacheProvider).AssemblyQualifiedName)
        ' The context class depends on the hosting environment; see GetSessionContextClass.
        cfg.SetProperty("current_session_context_class", GetSessionContextClass())
        cfg.SetProperty("dialect", GetType(NHibernate.Dialect.MsSql2012Dialect).FullName)
        cfg.SetProperty("hbm2ddl.keywords", "auto-quote")
        cfg.SetProperty("sql_exception_converter", GetType(DatabaseException.Converter).AssemblyQualifiedName)
        ' Statements are sent in batches of up to 20, and cached entries expire after 300 seconds
        ' by default.
        cfg.SetProperty("adonet.batch_size", "20") ' 20
        cfg.SetProperty("cache.default_expiration", "300") ' 5 min
        cfg.SetProperty("command_timeout", "120") ' 2 min
        cfg.SetProperty("connection.isolation", "ReadCommitted")
        cfg.SetProperty("prepare_sql", "false")
        cfg.SetProperty("query.startup_check", "true")
        cfg.SetProperty("cache.use_query_cache", "true")
        cfg.SetProperty("session_factory_name", "Core")

        ' Debug
        cfg.SetProperty("generate_statistics", False.ToString())
        cfg.SetProperty("format_sql", "false")
        cfg.SetProperty("show_sql", "false")
        cfg.SetProperty("use_sql_comments", "false")

        Return cfg
    End Function

    Private Shared Function GetSessionContextClass() As String
        ' AppDomainAppId is non-null only under ASP.NET hosting, where the current session is kept
        ' per web request; elsewhere each thread keeps its own.
        If System.Web.HttpRuntime.AppDomainAppId IsNot Nothing Then
            If Log.IsDebugEnabled Then Log.Debug("Using WebSessionContext ...")
            Return GetType(WebSessionContext).FullName
        Else
            If Log.IsDebugEnabled Then Log.Debug("Using ThreadStaticSessionContext ...")
            Return GetType(ThreadStaticSessionContext).FullName
        End If
    End Function

    Private Shared Sub RegisterMappingAssemblies(ByVal cfg As Configuration)
        If Log.IsDebugEnabled Then Log.Debug("Registering Mapping Assemblies ...")
        ' Every assembly carrying MappingAssemblyAttribute found by AssemblyLoader has its
        ' embedded mapping resources added to the configuration.
        For Each assembley In AssemblyLoader.List(Of MappingAssemblyAttribute)()
            cfg.AddAssembly(assembley)
            If Log.IsDebugEnabled Then Log.DebugFormat("Registered: {0}", assembley.GetName().Name)
        Next
    End Sub

#End Region

End Class
