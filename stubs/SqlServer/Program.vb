' Stand-in for SQL Server: listens on 127.0.0.1 (port from the argument --port, the environment variable
' SQLSERVER_PORT, else 1433), speaks TDS 7.4 to the program's SqlClient and hands every batch, RPC call and
' transaction request on to PostgreSQL (--pg or SQLSERVER_PG: an Npgsql connection string without database).
' It stores nothing itself.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Public Module Program

    Public Function Main(args As String()) As Integer
        Dim port As Integer = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT") > "", CInt(Environment.GetEnvironmentVariable("SQLSERVER_PORT")), 1433)
        Dim pg As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PG"), "Host=127.0.0.1;Port=5432;Username=postgres")
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--pg" Then pg = args(i + 1)
        Next

        ' Every database is made from template1, so the compatibility objects go there once, and into postgres (master).
        Dim compat As String
        Using s = GetType(Program).Assembly.GetManifestResourceStream("Compat.sql"), r As New StreamReader(s)
            compat = r.ReadToEnd()
        End Using
        For Each db In {"template1", "postgres"}
            Using cn As New NpgsqlConnection(TdsSession.PgConnectionString(pg, db)), cmd As New NpgsqlCommand(compat, cn)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:{0}, handing on to PostgreSQL ({1})", port, pg)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsSession(client, pg).Run())
            t.IsBackground = True
            t.Start()
        Loop
    End Function

End Module
