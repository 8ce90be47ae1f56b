Imports Sydatra.Core.Internals
Imports Sydatra.Server.Services

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The server's own start, past the parts that still wait (ServerManager): a database installed through
''' DBX on the SQL Server stand-in (stubs/SqlServer/db.sh start), SessionManager's factory on it, and every
''' service of the server assemblies registered by ServiceManager. Done once for all the tests.
''' </summary>
Friend Module Server

    Private Const DbName As String = "LorroZaServerTests"
    Private ReadOnly Lock As New Object
    Private Done As Boolean

    Friend Sub Init()
        SyncLock Lock
            If Done Then Return
            TestDatabase.Install(DbName)

            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory(ConnectionString(DbName))
            ServiceManager.InitServices()
            Done = True
        End SyncLock
    End Sub

End Module
