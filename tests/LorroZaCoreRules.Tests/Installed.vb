Imports Sydatra.Core.Internals
Imports Sydatra.Data
''' <summary>
''' The test database (hibernate.cfg.xml names it) installed through the install tool on the SQL Server stand-in
''' (stubs/SqlServer/db.sh start), once for the tests that run rules on stored entities.
''' </summary>
Friend Module Installed

    Private Const DbName As String = "LorroZaCoreRulesTests"
    Friend ReadOnly ConnectionString As String = TestDatabase.ConnectionString(DbName)
    Private ReadOnly Lock As New Object
    Private Done As Boolean

    Friend Sub Init()
        SyncLock Lock
            If Done Then Return
            TestDatabase.Install(DbName)
            Done = True
        End SyncLock
        InitFactory()
    End Sub

    ''' <summary>
    ''' The session factory on the test database, made once; the tests that never connect need no installation.
    ''' </summary>
    Friend Sub InitFactory()
        If SessionManager.GetFactory() Is Nothing Then
            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory(ConnectionString)
        End If
    End Sub

End Module
