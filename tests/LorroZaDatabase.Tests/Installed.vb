Imports Sydatra.Core.Internals

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A database installed through the install tool's own DBX on the SQL Server stand-in (stubs/SqlServer, which
''' hands everything on to PostgreSQL; it must run: stubs/SqlServer/db.sh start), and SessionManager's factory
''' built on it with every mapping assembly, as the server's start builds it. Installed once for all the tests.
''' </summary>
Friend Module Installed

    Private Const DbName As String = "LorroZaDatabaseTests"
    Private ReadOnly Lock As New Object
    Private Done As Boolean

    Friend Sub Init()
        SyncLock Lock
            If Done Then Return
            TestDatabase.Install(DbName)

            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory(ConnectionString(DbName))
            Done = True
        End SyncLock
    End Sub

End Module
