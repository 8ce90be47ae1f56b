Imports System.Data.SqlClient
Imports System.Diagnostics
Imports Sydatra.Core.Internals
Imports Sydatra.Server.Services

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The server's start as far as the authenticators need it: a database installed through DBX on the SQL Server
''' stand-in (stubs/SqlServer/db.sh start), SessionManager's factory on it, and every service of the server
''' assemblies registered by ServiceManager. Done once for all the tests.
''' </summary>
Friend Module Server

    Private Const DbName As String = "LorroZaClientSharedTests"
    Private ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")
    Private ReadOnly Lock As New Object
    Private Done As Boolean

    Private Function ConnectionString(db As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=sa;Encrypt=False", Port, db)
    End Function

    Friend Sub Init()
        SyncLock Lock
            If Done Then Return
            SqlConnection.ClearAllPools()
            Using con As New SqlConnection(ConnectionString("master"))
                con.Open()
                Dim cmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE [name] = @name", con)
                cmd.Parameters.AddWithValue("@name", DbName)
                If CInt(cmd.ExecuteScalar()) > 0 Then Call New SqlCommand("DROP DATABASE [" & DbName & "]", con).ExecuteNonQuery()
            End Using

            Dim tool = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LorroZaToolsPDDBX.exe")
            Dim args = String.Format("""{0}"" /install /q /sv:127.0.0.1,{1} /un:sa /pw:sa /db:{2}", tool, Port, DbName)
            Using install = Process.Start(New ProcessStartInfo("mono", args) With {.UseShellExecute = False})
                install.WaitForExit()
                If install.ExitCode <> 0 Then Throw New InvalidOperationException("The install failed: " & install.ExitCode)
            End Using

            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory(ConnectionString(DbName))
            ServiceManager.InitServices()
            Done = True
        End SyncLock
    End Sub

End Module
