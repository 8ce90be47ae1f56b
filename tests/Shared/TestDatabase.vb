Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO

''' <summary>
''' A test's own database, installed through the install tool as the README runs it (mono LorroZaToolsPDDBX.exe
''' /install) on the SQL Server stand-in (stubs/SqlServer/db.sh start; SQLSERVER_PORT moves it from 1433), dropped
''' first when an earlier run left it. Linked into each test project that needs one.
''' </summary>
Friend Module TestDatabase

    Private ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")

    Friend Function ConnectionString(db As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=sa;Encrypt=False", Port, db)
    End Function

    Friend Sub Install(db As String)
        SqlConnection.ClearAllPools()
        Using cn As New SqlConnection(ConnectionString("master"))
            cn.Open()
            Dim exists As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE [name] = @name", cn)
            exists.Parameters.AddWithValue("@name", db)
            If CInt(exists.ExecuteScalar()) > 0 Then Call New SqlCommand("DROP DATABASE [" & db & "]", cn).ExecuteNonQuery()
        End Using

        Dim output As String = Nothing
        If Run(db, "/install", output) <> 0 Then Throw New InvalidOperationException("The install failed: " & output)
    End Sub

    ''' <summary>
    ''' Runs the install tool quietly on the database with the switches, as the README runs it: its exit code, and
    ''' what it wrote.
    ''' </summary>
    Friend Function Run(db As String, switches As String, ByRef output As String) As Integer
        Dim tool = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LorroZaToolsPDDBX.exe")
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" {3} /q /sv:127.0.0.1,{1} /un:sa /pw:sa /db:{2}", tool, Port, db, switches)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(start)
            Dim stdout = p.StandardOutput.ReadToEndAsync()
            Dim errors = p.StandardError.ReadToEnd()
            p.WaitForExit()
            output = stdout.Result & errors
            Return p.ExitCode
        End Using
    End Function

End Module
