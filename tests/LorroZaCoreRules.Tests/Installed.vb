Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' The test database (hibernate.cfg.xml names it; SQLSERVER_PORT moves the server) installed through the install tool on the SQL Server stand-in
''' (stubs/SqlServer/db.sh start), once for the tests that run rules on stored entities.
''' </summary>
Friend Module Installed

    Private Const DbName As String = "LorroZaCoreRulesTests"
    Private ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")
    Friend ReadOnly ConnectionString As String = String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=sa;Encrypt=False", Port, DbName)
    Private ReadOnly Lock As New Object
    Private Done As Boolean

    Friend Sub Init()
        SyncLock Lock
            If Done Then Return
            SqlConnection.ClearAllPools()
            Using cn As New SqlConnection("Data Source=127.0.0.1," & Port & ";Initial Catalog=master;User ID=sa;Password=sa;Encrypt=False")
                cn.Open()
                Dim exists As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE [name] = @name", cn)
                exists.Parameters.AddWithValue("@name", DbName)
                If CInt(exists.ExecuteScalar()) > 0 Then Call New SqlCommand("DROP DATABASE [" & DbName & "]", cn).ExecuteNonQuery()
            End Using

            Dim tool = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LorroZaToolsPDDBX.exe")
            Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" /install /q /sv:127.0.0.1,{1} /un:sa /pw:sa /db:{2}", tool, Port, DbName)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            start.EnvironmentVariables("MONO_IOMAP") = "all"
            Using p = Process.Start(start)
                Dim output = p.StandardOutput.ReadToEndAsync()
                Dim errors = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("The install failed: " & output.Result & errors)
            End Using
            Done = True
        End SyncLock
    End Sub

End Module
