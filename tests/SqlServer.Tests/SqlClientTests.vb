' Tests of the SQL Server stand-in (stubs/SqlServer, which hands everything on to PostgreSQL), through
' System.Data.SqlClient as the program uses it. The stand-in must run: stubs/SqlServer/db.sh start.
<Collection("Database")>
Public Class SqlClientTests

    Public Sub New(db As Database)
    End Sub

    <Fact>
    Public Sub ParametersAndColumnTypesRoundTrip()
        Using cn = Database.Open()
            Database.Exec(cn, "CREATE TABLE [dbo].[Sample] ([ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Big] bigint NULL, [Flag] bit NULL,
                [Name] nvarchar(100) NULL, [Key] uniqueidentifier NULL, [When] datetime NULL, [Amount] decimal(18,4) NULL,
                [Ratio] float NULL, [Data] varbinary(max) NULL, [Notes] nvarchar(max) NULL)")
            Dim key = Guid.NewGuid()
            Dim data = New Byte() {0, 1, 2, 255}
            Dim notes = New String("x"c, 9000)
            ' As ExtensionDAO sends it: an INSERT and SCOPE_IDENTITY() without a semicolon between them.
            Dim id = Database.Exec(cn, "INSERT INTO [dbo].[Sample] ([Big], [Flag], [Name], [Key], [When], [Amount], [Ratio], [Data], [Notes])
                VALUES (@big, @flag, @name, @key, @when, @amount, @ratio, @data, @notes)
                SELECT SCOPE_IDENTITY() AS [ID]",
                New SqlParameter("@big", 5000000000L), New SqlParameter("@flag", True), New SqlParameter("@name", "Grüße 'quoted'"),
                New SqlParameter("@key", key), New SqlParameter("@when", New Date(2024, 2, 29, 13, 45, 10, 500)),
                New SqlParameter("@amount", 1234.5678D), New SqlParameter("@ratio", 0.25), New SqlParameter("@data", data),
                New SqlParameter("@notes", notes))
            Assert.Equal(1L, Convert.ToInt64(id))
            Database.Exec(cn, "INSERT INTO [dbo].[Sample] ([Name]) VALUES (N'second')")

            Using cmd As New SqlCommand("SELECT [ID], [Big], [Flag], [Name], [Key], [When], [Amount], [Ratio], [Data], [Notes] FROM [dbo].[Sample] ORDER BY [ID]", cn),
                  r = cmd.ExecuteReader()
                Assert.True(r.Read())
                Assert.Equal(1, r.GetInt32(0))
                Assert.Equal(5000000000L, r.GetInt64(1))
                Assert.True(r.GetBoolean(2))
                Assert.Equal("Grüße 'quoted'", r.GetString(3))
                Assert.Equal(key, r.GetGuid(4))
                Assert.Equal(New Date(2024, 2, 29, 13, 45, 10, 500), r.GetDateTime(5))
                Assert.Equal(1234.5678D, r.GetDecimal(6))
                Assert.Equal(0.25, r.GetDouble(7))
                Assert.Equal(data, CType(r("Data"), Byte()))
                Assert.Equal(notes, r.GetString(9))
                Assert.True(r.Read())
                Assert.Equal("second", r("name"))
                Assert.True(r.IsDBNull(1) And r.IsDBNull(2) And r.IsDBNull(4) And r.IsDBNull(5) And r.IsDBNull(6) And r.IsDBNull(8))
                Assert.False(r.Read())
            End Using
            ' NHibernate's forms: named parameters through sp_executesql, COUNT_BIG, paging, TOP, ISNULL.
            Assert.Equal(2L, Database.Exec(cn, "SELECT COUNT_BIG(*) FROM [dbo].[Sample] WHERE ISNULL([Big], 0) = @p0 OR [Flag] = @p1",
                New SqlParameter("@p0", 0), New SqlParameter("@p1", True)))
            Assert.Equal("second", Database.Exec(cn, "SELECT [Name] FROM [dbo].[Sample] ORDER BY [ID] OFFSET @p0 ROWS FETCH FIRST @p1 ROWS ONLY",
                New SqlParameter("@p0", 1), New SqlParameter("@p1", 1)))
            Assert.Equal(2, Database.Exec(cn, "SELECT TOP (1) [ID] FROM [dbo].[Sample] ORDER BY [ID] DESC"))
            Using cmd As New SqlCommand("UPDATE [dbo].[Sample] SET [When] = GETDATE(), [Key] = NEWID() WHERE [Key] IS NULL", cn)
                Assert.Equal(1, cmd.ExecuteNonQuery())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TransactionsRollBackAndSurviveAFailedStatement()
        Using cn = Database.Open()
            Database.Exec(cn, "CREATE TABLE [Tx] ([ID] int NOT NULL PRIMARY KEY)")
            Using tx = cn.BeginTransaction(), cmd As New SqlCommand("INSERT INTO [Tx] VALUES (1)", cn, tx)
                cmd.ExecuteNonQuery()
                tx.Rollback()
            End Using
            Assert.Equal(0, Database.Exec(cn, "SELECT COUNT(*) FROM [Tx]"))

            ' As on SQL Server, a failing statement is undone alone and the transaction goes on.
            Using tx = cn.BeginTransaction()
                Using cmd As New SqlCommand("INSERT INTO [Tx] VALUES (2)", cn, tx)
                    cmd.ExecuteNonQuery()
                    Assert.Throws(Of SqlException)(Sub() cmd.ExecuteNonQuery())
                End Using
                tx.Commit()
            End Using
            Assert.Equal(1, Database.Exec(cn, "SELECT COUNT(*) FROM [Tx]"))
        End Using
    End Sub

    <Fact>
    Public Sub ConstraintViolationsArriveAsTheNumbersDatabaseExceptionMaps()
        Using cn = Database.Open()
            Database.Exec(cn, "CREATE TABLE [Parent] ([ID] int NOT NULL PRIMARY KEY, [Code] nvarchar(10) NOT NULL UNIQUE)")
            Database.Exec(cn, "CREATE TABLE [Child] ([ID] int NOT NULL, [ParentID] int NOT NULL REFERENCES [Parent] ([ID]))")
            Database.Exec(cn, "INSERT INTO [Parent] VALUES (1, 'a')")
            Dim unique = Assert.Throws(Of SqlException)(Sub() Database.Exec(cn, "INSERT INTO [Parent] VALUES (@p0, @p1)", New SqlParameter("@p0", 2), New SqlParameter("@p1", "a")))
            Assert.Equal(2627, unique.Number)
            Dim foreign = Assert.Throws(Of SqlException)(Sub() Database.Exec(cn, "INSERT INTO [Child] VALUES (1, 99)"))
            Assert.Equal(547, foreign.Number)
            ' The connection stays usable.
            Assert.Equal(1, Database.Exec(cn, "SELECT COUNT(*) FROM [Parent]"))
        End Using
    End Sub

    <Fact>
    Public Sub FunctionsProceduresAndRenames()
        Using cn = Database.Open()
            ' The database's own functions and procedures are PostgreSQL functions.
            Database.Exec(cn, "CREATE TABLE [Item] ([Name] nvarchar(50) NOT NULL)")
            Database.Exec(cn, "CREATE FUNCTION addone(x int) RETURNS int LANGUAGE sql AS $$ SELECT x + 1 $$")
            Database.Exec(cn, "CREATE FUNCTION renameitem(oldname text, newname text) RETURNS void LANGUAGE sql AS $$ UPDATE item SET name = newname WHERE name = oldname $$")
            Database.Exec(cn, "INSERT INTO [Item] VALUES ('old')")

            Assert.Equal(42, Database.Exec(cn, "SELECT [dbo].[AddOne](@p0);", New SqlParameter("@p0", 41)))
            Database.Exec(cn, "EXEC [dbo].[RenameItem] @oldName=@p0, @newName=@p1", New SqlParameter("@p0", "old"), New SqlParameter("@p1", "new"))
            Assert.Equal("new", Database.Exec(cn, "SELECT [Name] FROM [Item]"))
            Using cmd As New SqlCommand("[dbo].[RenameItem]", cn) With {.CommandType = CommandType.StoredProcedure}
                cmd.Parameters.AddWithValue("@oldName", "new")
                cmd.Parameters.AddWithValue("@newName", "newer")
                cmd.ExecuteNonQuery()
            End Using
            Assert.Equal("newer", Database.Exec(cn, "SELECT [Name] FROM [Item]"))
            Assert.Equal(2812, Assert.Throws(Of SqlException)(Sub() Database.Exec(cn, "EXEC [dbo].[NoSuchProc] @a=1")).Number)

            Database.Exec(cn, "EXEC sp_rename '[dbo].[Item].[Name]', 'Title', 'COLUMN';" & vbCrLf & "EXEC sp_rename '[dbo].[Item]', 'Thing';")
            Assert.Equal("newer", Database.Exec(cn, "SELECT [Title] FROM [Thing]"))
        End Using
    End Sub

End Class
