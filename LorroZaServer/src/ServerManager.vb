' Starts the server subsystem once per process. Init takes a lock, rejects a second call, and sets
' up logging and application paths. Then, running as the system user, it loads assemblies and
' brings up events, queries, security, data, licensing, plugins, services and jobs, and finally
' starts three recurring background tasks. A failure in that sequence is logged and rethrown, and
' a data-layer failure also closes the session factory first. The logging helpers write divider
' lines and optional verbose or debug detail around each section.
Imports System.Diagnostics
Imports System.IO
Imports AutoMapper
Imports Sydatra.Core.Security
Imports Sydatra.Core.Tasks
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Logging
Imports Sydatra.Services
Imports Sydatra.Server
Imports Sydatra.Server.Services
Imports LorroZa.Core
Imports LorroZa.Server.DataLoader
Imports LorroZa.Server.Licensing
Imports LorroZa.Server.Plugins
Imports LorroZa.Server.Tasks
Imports Sydatra.Core

Partial Public NotInheritable Class ServerManager

    ''' <summary>
    ''' Assigned by InitLog and Nothing until then, so InitApp, InitDAL and the log helpers must
    ''' only run after InitLog.
    ''' </summary>
    Private Shared Log As ILog

    ''' <summary>
    ''' Set inside the lock before any setup work, so a failed Init still counts as called and a
    ''' retry throws instead of re-running the setup.
    ''' </summary>
    Private Shared InitCalled As Boolean = False
    Private Shared ReadOnly InitLock As New Object

#Region " Logging "

    Private Shared ReadOnly Property LogDiv As String
        Get
            Return New String("="c, 50)
        End Get
    End Property

    Private Shared ReadOnly Property LogSep As String
        Get
            Return New String("-"c, 50)
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Private so no instance is created; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Init "

    ''' <summary>
    ''' Initializes the Server Subsystem.
    ''' </summary>
    ''' <param name="config">Server Configuration.</param>
    Public Shared Sub Init(config As Configuration)
        SyncLock InitLock
            If InitCalled Then Throw New ServerException("Init called multiple times!")
            InitCalled = True

            Dim sw As Stopwatch = Stopwatch.StartNew
            Dim ver As Version = Application.GetVersion

            ' Logging comes first because InitApp writes the startup header through Log.
            InitLog()
            InitApp(config, ver)

            ' Every step in this block runs under the system identity, and the identity scope ends
            ' when the Using block exits, including when an exception escapes.
            Using CurrentUser.AsSystem()
                Try
                    AssemblyLoader.Init({config.BinPath})

                    Core.Canvas.Element.RegisterKnownTypes()

                    EventManager.Init()

                    Core.Queries.QueryConfiguration.Init()

                    Security.SecurityManager.Init()

                    ' The application version is passed to InitDAL for the database compatibility
                    ' check and to the plugin manager.
                    InitDAL(ver)
                    InitLicensing()
                    InitPlugins(ver)
                    InitServices()
                    InitJobs()

                    ExpiredUsersTask.Start()
                    ExpireTransientsTask.Start()
                    WorkCleanupTask.Start()

                Catch ex As Exception
                    Log.Info(LogDiv)
                    Log.Error("Init failed.", ex)
                    Throw
                End Try
            End Using

            ' GC.Collect runs first, and GetTotalMemory(True) also waits for collection, so the
            ' estimate reflects live objects only.
            GC.Collect()
            If Log.IsDebugEnabled Then
                Dim mem As Long = GC.GetTotalMemory(True)
                Log.Info(LogSep)
                Log.InfoFormat("Estimated memory usage: ~{0:n0}", FormatBytes(mem))
                Log.InfoFormat("Initialization complete. ({0:n0} ms)", sw.ElapsedMilliseconds)
            End If

            Log.Info(LogDiv)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Configures logging and binds the shared Log; Init calls it before anything writes to Log.
    ''' </summary>
    Public Shared Sub InitLog()
        LogConfigurator.Configure()
        Log = LogManager.GetLogger(Of ServerManager)()
    End Sub

    Private Shared Sub InitApp(config As Configuration, ver As Version)
        Application.Path = config.AppPath
        Application.VirtualPath = config.VirtualPath
        CurrentUser.SetNameFunc(config.UserNameFunc)

        LogHeader(ver)
    End Sub

    ''' <summary>
    ''' Initializes the Data Sub-system. Also checks for database compatibility.
    ''' </summary>
    Private Shared Sub InitDAL(appVer As Version)

        Try
            SessionManager.InitFactory(Nothing)

            ' One session covers the version check and the audit, settings, document-type and
            ' canvas-purge setup that follow.
            Using New DataSession
                Dim dbVer As Version = Database.GetVersion()
                ' The check applies only when Database.CheckVersion is set, and it passes when
                ' appVer equals either the base version or dbVer. With base 3.0, appVer 3.2 and
                ' dbVer 3.1 it throws, while dbVer 3.2 passes, and appVer 3.0 passes for any
                ' dbVer.
                If Database.CheckVersion AndAlso appVer <> Application.GetBaseVersion() AndAlso appVer <> dbVer Then
                    Throw New ServerException(String.Format("Database version {0} not supported.", dbVer))
                End If

                If IsVerbose() Then
                    Log.Info(LogSep)
                    Log.InfoFormat("Database Host: [{0}]", ServerInfo.GetSQLServerHost())
                    Log.InfoFormat("Database Name: [{0}] (v{1})", Database.GetName, dbVer)

                    If Log.IsDebugEnabled Then
                        Log.Info(LogSep)
                        Log.Info(ServerInfo.GetSQLServerVersion)
                    End If
                End If

                Database.InitAudit()
                Core.Settings.SystemSetting.Init()
                Core.Files.DocumentType.InitDefault()

                Core.Canvas.CanvasSession.Purge()
            End Using
        Catch ex As Exception
            ' The factory is closed on any failure before the exception continues up to Init.
            SessionManager.CloseFactory()
            Throw
        End Try
    End Sub

    Private Shared Sub InitPlugins(ver As Version)
        LogSection(Of PluginManager)()
        PluginManager.InitPlugins(ver)
    End Sub

    Private Shared Sub InitLicensing()
        LogSection(Of LicenseManager)()
        LicenseManager.InitLicensing()
    End Sub

    Private Shared Sub InitServices()
        LogSection(Of Sydatra.Server.Services.ServiceManager)()
        Sydatra.Server.Services.ServiceManager.InitServices()
    End Sub

    Private Shared Sub InitJobs()
        ' The separator is written only when the logger named Quartz is enabled at Info level.
        If LogManager.GetLogger("Quartz").IsInfoEnabled Then Log.Info(LogSep)
        Core.Rules.Jobs.JobManager.Init()
    End Sub

    Private Shared Function IsVerbose() As Boolean
        ' Defaults to True when the setting is absent, so host, path and database details are
        ' logged unless the setting turns them off.
        Return AppSettings.GetBoolean("Server.Manager.Verbose", True)
    End Function

    Private Shared Sub LogHeader(ver As Version)
        Log.Info(LogDiv)
        Log.InfoFormat("{0} v{1}", Application.GetProductName, ver)

        If IsVerbose() Then
            Log.Info(LogSep)
            Log.InfoFormat("Host: [{0}]", ServerInfo.GetHostPath)
            Log.InfoFormat("Path: [{0}]", Application.Path)

            If Log.IsDebugEnabled Then
                Log.Info(LogSep)
                Log.Info(ServerInfo.GetHostVersion)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a separator through the section type's own logger, so it appears only when that
    ''' logger is at Debug level.
    ''' </summary>
    Private Shared Sub LogSection(Of T)()
        Dim sectionLog As ILog = LogManager.GetLogger(Of T)()
        If sectionLog.IsDebugEnabled Then sectionLog.Debug(LogSep)
    End Sub

#End Region
End Class
