' Keeps one process-wide NHibernate session factory and its command timeout in shared fields.
' InitFactory builds the factory once from code-set defaults, mapping assemblies found by
' attribute and audit listeners, then reads the configuration file. CloseFactory releases it.
' Sessions come from that factory, either opened directly or bound to and unbound from the current
' session context. That context is web-based when hosted by ASP.NET and thread-static otherwise.
' InitFactory must run first, because OpenSession, GetCurrentSession and the query lookups call
' the factory directly.
Imports NHibernate
Imports NHibernate.Caches.SysCache
Imports NHibernate.Cfg
Imports Sydatra.Logging

Public NotInheritable Class SessionManager

#Region " Private "

    Private Const IsDebug As Boolean = False

    ''' <summary>
    ''' Nothing until InitFactory runs and again after CloseFactory, so a closed factory can be
    ''' rebuilt.
    ''' </summary>
    Private Shared Factory As ISessionFactory

    ''' <summary>
    ''' Read back from the built configuration; it stays 0 until InitFactory has run.
    ''' </summary>
    Private Shared Timeout As Integer

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised with the session just removed from the context while it is still open. If a handler
    ''' throws, the session is still closed and the exception propagates.
    ''' </summary>
    Public Shared Event UnBind(ByVal session As ISession)

#End Region

#Region " Constructor "

    Private Sub New()
        ' Do Nothing
    End Sub

#End Region

#Region "  Factory  "

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Sub InitFactory(Optional ByVal constr As String = Nothing)

        ' Later calls are no-ops, and their connection string is ignored. Using a different
        ' connection needs CloseFactory first.
        If Factory IsNot Nothing Then
            If Log.IsDebugEnabled Then
                Log.Debug("Session Factory already initialized.")
            End If
            Return
        End If

        If Log.IsDebugEnabled Then
            Log.Debug("Session Factory initializing ...")
            Log.DebugFormat("NHibernate Version {0}", NHibernate.Cfg.Environment.Version)
        End If

        ' Init Profiler (Recommended to do first)
        If IsProfilerEnabled() Then
            If Log.IsDebugEnabled Then
                Log.Debug("NHibernateProfiler.Initialize")
            End If
            HibernatingRhinos.Profiler.Appender.NHibernate.NHibernateProfiler.Initialize()
        End If

        ' Stopwatch
        Dim stopWatch As Stopwatch = Stopwatch.StartNew()

        ' Init NHibernate Configuration
        Dim config As Configuration = SessionManager.GetConfiguration(constr)

        ' Init Mapping
        SessionManager.RegisterMappingAssemblies(config)

        ' Add Audit Listeners
        Sydatra.Data.Audit.AuditEngine.AddListeners(config)

        ' Read Configuration File
        config = config.Configure()

        ' Show Current Properties
        If Log.IsDebugEnabled Then
            ' Properties are logged sorted case-insensitively, and any key containing
            ' connection_string is masked so the connection string never reaches the log.
            For Each key As String In config.Properties.Keys.OrderBy(Function(k) k.ToLower())
                If key.IndexOf("connection_string", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Log.DebugFormat("{0} = [{1}]", key, "***")
                Else
                    Log.DebugFormat("{0} = [{1}]", key, config.Properties(key))
                End If
            Next
        End If

        ' Build SessionFactory
        Factory = config.BuildSessionFactory()

        ' Read Timeout
        Timeout = NHibernate.Util.PropertiesHelper.GetInt32("command_timeout", config.Properties, 120)

        ' Stop Watch
        If Log.IsDebugEnabled Then
            ' The elapsed time covers configuration, mapping registration and factory building.
            Log.DebugFormat("Session Factory initialized. ({0:n0} ms)", stopWatch.ElapsedMilliseconds)
        End If

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Sub CloseFactory()

        ' Does nothing without a factory; otherwise it closes the factory and clears the field so
        ' InitFactory can build a new one.
        If Factory IsNot Nothing Then
            Factory.Close()
            Factory = Nothing

            ' Close Profiler
            If SessionManager.IsProfilerEnabled() Then
                If Log.IsDebugEnabled Then
                    Log.Debug("NHibernateProfiler.Shutdown")
                End If
                ' Pending profiler messages are flushed before shutdown so they are not lost.
                HibernatingRhinos.Profiler.Appender.ProfilerInfrastructure.FlushAllMessages()
                HibernatingRhinos.Profiler.Appender.NHibernate.NHibernateProfiler.Shutdown()
            End If

            If Log.IsDebugEnabled Then
                Log.Debug("Session Factory closed.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function GetFactory() As ISessionFactory

        ' Returns Nothing before InitFactory or after CloseFactory.
        Return Factory

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function GetCommandTimeout() As Integer

        ' Both the code-set default and the read fallback are 120, so this is 120 unless the
        ' configuration file overrides command_timeout.
        Return Timeout

    End Function


    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Sub ClearCache()

        ' Evicts only the factory-level second-level cache: queries, then every collection role,
        ' then every entity. Sessions already open keep their own first-level state.
        If Factory IsNot Nothing Then

            ' Clear Query Cache
            Factory.EvictQueries()

            ' Clear Collection Cache
            For Each collectionName As String In Factory.GetAllCollectionMetadata.Keys
                Factory.EvictCollection(collectionName)
            Next

            ' Clear Class Cache
            For Each className As String In Factory.GetAllClassMetadata.Keys
                Factory.EvictEntity(className)
            Next

        End If

    End Sub

#End Region

#Region " Session "

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function OpenSession() As ISession

        ' The session is not bound to the context, so the caller owns it and should release it
        ' with CloseSession.
        Return Factory.OpenSession()

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Sub CloseSession(ByVal session As ISession)

        ' Null or already closed sessions are ignored. An active transaction is rolled back before
        ' closing, so uncommitted work is discarded.
        If session IsNot Nothing AndAlso session.IsOpen Then
            If session.Transaction.IsActive Then
                Try
                    session.Transaction.Rollback()
                    If Log.IsDebugEnabled Then
                        Log.Warn("Rollback!")
                    End If
                Catch ex As Exception
                    ' A failed rollback is logged and swallowed so that Close still runs.
                    If Log.IsWarnEnabled Then
                        Log.Warn("Rollback failed!", ex)
                    End If
                End Try
            End If

            ' Close Session
            session.Close()

            If Log.IsDebugEnabled Then
                Log.Debug("Session closed.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function GetCurrentSession() As ISession

        ' Check Session Bound
        Return Factory.GetCurrentSession()

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function HasCurrentSession() As Boolean

        ' The binding is checked for this factory only.
        Return NHibernate.Context.CurrentSessionContext.HasBind(Factory)

    End Function

#End Region

#Region "  Query  "

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function GetQueryHQL(ByVal name As String) As String

        ' Returns the stored text of an HQL query named in the registered mappings without
        ' executing it.
        Return SessionManager.GetFactoryImplementor().GetNamedQuery(name).QueryString

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function GetQuerySQL(ByVal name As String) As String

        ' Same lookup for named native SQL queries.
        Return SessionManager.GetFactoryImplementor().GetNamedSQLQuery(name).QueryString

    End Function

#End Region

#Region " Bind / Unbind "

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Function BindSession() As Boolean

        ' Returns False and keeps the existing session when one is bound. It returns True only
        ' when this call opened and bound a new session, so the result tells the caller whether it
        ' created the binding.
        If SessionManager.HasCurrentSession Then
            If Log.IsDebugEnabled Then
                Log.Debug("Session already bound.")
            End If
            Return False
        End If

        ' Open/Bind Session
        NHibernate.Context.CurrentSessionContext.Bind(SessionManager.OpenSession)

        If Log.IsDebugEnabled Then
            Log.Debug("Session bound.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Sub UnbindSession()

        ' Unbind/Close Session
        Dim session As ISession = NHibernate.Context.CurrentSessionContext.Unbind(Factory)
        ' Unbind yields Nothing when no session is bound, so unbinding twice is harmless.
        If session Is Nothing Then
            If Log.IsDebugEnabled Then
                Log.Debug("Session already unbound.")
            End If
            Return
        End If

        ' Log
        If Log.IsDebugEnabled Then
            Log.Debug("Session unbound.")
        End If

        ' Event
        Try
            ' The Finally block closes the session, with its rollback, even when a handler throws.
            RaiseEvent UnBind(session)
        Finally
            ' Close
            SessionManager.CloseSession(session)
        End Try

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    Public Shared Sub RebindSession()
        ' Unbinding first keeps BindSession from finding the old session and returning False. The
        ' result is a fresh session, with any active transaction of the old one rolled back.
        SessionManager.UnbindSession()
        SessionManager.BindSession()
    End Sub

#End Region

#Region "  Properties  "

    ''' <summary>
    ''' The built factory implements the engine interface, which exposes the named query
    ''' definitions.
    ''' </summary>
    Private Shared Function GetFactoryImplementor() As NHibernate.Engine.ISessionFactoryImplementor
        Return CType(SessionManager.GetFactory(), NHibernate.Engine.ISessionFactoryImplementor)
    End Function

    ''' <summary>
    ''' These are programmatic defaults applied before the configuration file is read. Without a
    ''' non-blank argument, the connection string must come from that file.
    ''' </summary>
    Private Shared Function GetConfiguration(ByVal conStr As String) As Configuration

        ' Se valor predeterminado
        Dim config As New Configuration()

        If Not String.IsNullOrWhiteSpace(conStr) Then
            config.SetProperty("connection.connection_string", conStr)
        End If

        ' SysCache backs the second-level cache and query cache, with entries expiring after 300
        ' seconds by default.
        config.SetProperty("cache.provider_class", GetType(SysCacheProvider).AssemblyQualifiedName)

        config.SetProperty("current_session_context_class", GetSessionContextClass())

        ' SQL generation targets SQL Server 2012.
        config.SetProperty("dialect", GetType(NHibernate.Dialect.MsSql2012Dialect).AssemblyQualifiedName)

        ' ADO.NET exceptions are passed through DatabaseException.Converter.
        config.SetProperty("sql_exception_converter", GetType(DatabaseException.Converter).AssemblyQualifiedName)

        ' Up to 20 insert, update or delete statements are sent per round trip.
        config.SetProperty("adonet.batch_size", "20")

        config.SetProperty("cache.default_expiration", "300")

        ' Value in seconds; InitFactory reads it back into Timeout.
        config.SetProperty("command_timeout", "120")

        ' Use Only In Development
        config.SetProperty("format_sql", "false")

        ' Enable It If You Use A Profiler
        config.SetProperty("generate_statistics", IsProfilerEnabled.ToString())

        ' Import Keywords
        config.SetProperty("hbm2ddl.keywords", "auto-quote")

        ' Default Database Isolation Level
        config.SetProperty("connection.isolation", "ReadCommitted")

        ' Use Prepared Statements
        config.SetProperty("prepare_sql", "false")

        ' Verify Named Queries At Session Factory Creation
        config.SetProperty("query.startup_check", False.ToString())

        ' Give the SessionFactory a name or it will generate a GUID
        config.SetProperty("session_factory_name", "Core")

        ' Use Only In Development
        config.SetProperty("show_sql", "false")

        ' Coloca un caché a nivel de query
        config.SetProperty("cache.use_query_cache", "true")

        ' Use Only In Development
        config.SetProperty("use_sql_comments", "false")

        Return config
    End Function

    Private Shared Function GetSessionContextClass() As String

        Dim contextType As System.Type
        ' AppDomainAppId is set only under ASP.NET hosting, so web requests use SessionContext and
        ' other processes get one session per thread.
        If System.Web.HttpRuntime.AppDomainAppId IsNot Nothing Then
            contextType = GetType(SessionContext)
        Else
            contextType = GetType(NHibernate.Context.ThreadStaticSessionContext)
        End If

        If Log.IsDebugEnabled Then
            Log.DebugFormat("Using {0} ...", contextType.Name)
        End If

        Return contextType.AssemblyQualifiedName

    End Function

    Private Shared Function IsProfilerEnabled() As Boolean

        ' The app setting defaults to false. It controls profiler start and shutdown and whether
        ' statistics are generated.
        Return Sydatra.Core.Internals.AppSettings.GetBoolean("NHibernate.Profiler", False)

    End Function

    Private Shared Sub RegisterMappingAssemblies(ByVal config As Configuration)

        ' Log - Register Assemblies
        If Log.IsDebugEnabled Then
            Log.Debug("Registering Mapping Assemblies ...")
        End If

        ' Only assemblies carrying MappingAssemblyAttribute are registered; AddAssembly loads
        ' their embedded mapping resources.
        For Each asm As Reflection.Assembly In Sydatra.Core.Internals.AssemblyLoader.List(Of MappingAssemblyAttribute)()

            ' Register
            config.AddAssembly(asm)

            If Log.IsDebugEnabled Then
                Log.DebugFormat("Registered: {0}", asm.GetName.Name)
            End If

        Next

    End Sub

#End Region

#Region " Declarations "

    ''' <summary>
    ''' As a shared field it is initialized before any shared method runs, even though it is
    ''' declared last.
    ''' </summary>
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of SessionManager)()

#End Region

End Class
