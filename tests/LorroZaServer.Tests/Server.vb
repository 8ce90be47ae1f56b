Imports Sydatra.Data

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The server's own start, as Application_Start runs it: a database installed through DBX on the SQL Server
''' stand-in (stubs/SqlServer/db.sh start), SessionManager's factory built on it with the connection string that
''' the site's configuration would give (the bin folder's mapping assemblies loaded for it), then ServerManager.Init. Done once for all the tests; a start that
''' failed fails every test with its exception.
''' </summary>
Friend Module Server

    Private Const DbName As String = "LorroZaServerTests"
    Private ReadOnly Lock As New Object
    Private Started As Boolean
    Private Failure As Exception

    Friend ReadOnly Property Config As New ServerManager.Configuration With {
        .AppPath = AppDomain.CurrentDomain.BaseDirectory, .BinPath = AppDomain.CurrentDomain.BaseDirectory, .VirtualPath = "/"}

    Friend Sub Init()
        SyncLock Lock
            If Not Started Then
                Started = True
                Try
                    TestDatabase.Install(DbName)
                    Sydatra.Core.Internals.AssemblyLoader.Init(Config.BinPath)
                    SessionManager.InitFactory(ConnectionString(DbName))
                    ServerManager.Init(Config)
                Catch ex As Exception
                    Failure = ex
                End Try
            End If
            If Failure IsNot Nothing Then Throw New InvalidOperationException("The server did not start.", Failure)
        End SyncLock
    End Sub

End Module
