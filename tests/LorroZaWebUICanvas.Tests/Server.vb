Imports Sydatra.Core.Internals
Imports Sydatra.Server.Services

''' <summary>
''' The server in the tests' process, as the web application runs it: a database installed through the
''' install tool on the SQL Server stand-in (stubs/SqlServer/db.sh start), the canvas elements known to the
''' documents' serializer, SessionManager's factory on the database, the installation's keys and the services
''' registered by ServiceManager. Done once for all the tests.
''' </summary>
Friend Module Server

    Private Const DbName As String = "LorroZaWebUICanvasTests"
    Private ReadOnly Lock As New Object
    Private Done As Boolean

    Friend Sub Init()
        SyncLock Lock
            If Done Then Return
            TestDatabase.Install(DbName)

            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            LorroZa.Core.Canvas.Element.RegisterKnownTypes()
            SessionManager.InitFactory(ConnectionString(DbName))
            ' The installation's keys, as the server's start loads them (ServerManager.InitDAL).
            Using New DataSession
                LorroZa.Core.Settings.SystemSetting.Init()
            End Using
            ServiceManager.InitServices()
            ' The permission sets, as ServerManager.Init registers them before the services run.
            GetType(LorroZa.Server.ServerManager).Assembly.GetType("LorroZa.Server.Security.SecurityManager") _
                .GetMethod("Init", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).Invoke(Nothing, Nothing)
            Done = True
        End SyncLock
    End Sub

End Module
