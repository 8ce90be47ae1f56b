' Tests of the SQL Server stand-in (stubs/SqlServer, which hands everything on to PostgreSQL): a fresh
' database for the tests, made and dropped through the stand-in. The stand-in must run: stubs/SqlServer/db.sh start.
Public Class Database
    Implements IDisposable

    Public Const Name As String = "SqlServerTests"

    Public Shared Function ConnectionString(db As String) As String
        Dim port = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=stand-in;Encrypt=False", port, db)
    End Function

    Public Sub New()
        Using cn As New SqlConnection(ConnectionString("master"))
            cn.Open()
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE [name] = @name", cn)
                cmd.Parameters.AddWithValue("@name", Name)
                If CLng(cmd.ExecuteScalar()) > 0 Then Exec(cn, "DROP DATABASE [" & Name & "]")
            End Using
            ' As the install tool creates it.
            Exec(cn, "DECLARE @sql NVARCHAR(MAX);" & vbLf & "SET @sql = N'CREATE DATABASE ' + QUOTENAME(@dbname);" & vbLf & "EXEC(@sql);",
                 New SqlParameter("@dbname", Name))
        End Using
    End Sub

    Public Shared Function Open() As SqlConnection
        Dim cn As New SqlConnection(ConnectionString(Name))
        cn.Open()
        Return cn
    End Function

    Public Shared Function Exec(cn As SqlConnection, sql As String, ParamArray args As SqlParameter()) As Object
        Using cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddRange(args)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        Using cn As New SqlConnection(ConnectionString("master"))
            cn.Open()
            Exec(cn, "DROP DATABASE [" & Name & "]")
        End Using
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of Database)
End Class
