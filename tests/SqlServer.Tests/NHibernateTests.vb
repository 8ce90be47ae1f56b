Imports Sydatra.Core.Internals
Imports Sydatra.Data

' Tests of the SQL Server stand-in through an NHibernate session built by the data layer's own
' SessionManager configuration (MsSql2012Dialect, SqlClient). The stand-in must run: stubs/SqlServer/db.sh start.
<Collection("Database")>
Public Class NHibernateTests

    Public Sub New(db As Database)
        Using cn = Database.Open()
            Dim exists = Database.Exec(cn, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @name", New SqlParameter("@name", "Samples"))
            If CInt(exists) = 0 Then Database.Exec(cn, "CREATE TABLE [dbo].[Samples] ([Id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
                [Name] nvarchar(100) NULL UNIQUE, [Big] bigint NULL, [Flag] bit NULL, [Key] uniqueidentifier NULL, [When] datetime NULL,
                [Amount] decimal(18,4) NULL, [Ratio] float NULL, [Data] varbinary(max) NULL)")
            Database.Exec(cn, "DELETE FROM [dbo].[Samples]")
        End Using
        If SessionManager.GetFactory() Is Nothing Then
            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory(Database.ConnectionString(Database.Name))
        End If
    End Sub

    Private Shared Function NewSample(name As String) As Sample
        Return New Sample With {.Name = name, .Big = 5000000000L, .Flag = True, .Key = Guid.NewGuid(),
            .When = New Date(2024, 2, 29, 13, 45, 10), .Amount = 12.3456D, .Ratio = 0.5, .Data = {1, 2, 255}}
    End Function

    <Fact>
    Public Sub SavedObjectIsReadBackWithEveryType()
        Dim saved = NewSample("first")
        Using session As New CoreSession(), transaction As New CoreTransaction()
            CurrentSession.Persist(saved)
        End Using

        Using New CoreSession()
            Dim read = CurrentSession.Query(Of Sample)().Single(Function(s) s.Name = "first")
            Assert.Equal(saved.Id, read.Id)
            Assert.Equal(saved.Big, read.Big)
            Assert.True(read.Flag)
            Assert.Equal(saved.Key, read.Key)
            Assert.Equal(saved.When, read.When)
            Assert.Equal(saved.Amount, read.Amount)
            Assert.Equal(saved.Ratio, read.Ratio)
            Assert.Equal(saved.Data, read.Data)
        End Using
    End Sub

    <Fact>
    Public Sub RolledBackWorkAndBrokenConstraintLeaveNoRow()
        Using New CoreSession()
            Using tx = SessionManager.GetCurrentSession().BeginTransaction()
                CurrentSession.Persist(NewSample("undone"))
                tx.Rollback()
            End Using
        End Using

        Using session As New CoreSession(), transaction As New CoreTransaction()
            CurrentSession.Persist(NewSample("twice"))
        End Using
        Assert.Throws(Of UniqueConstraintException)(
            Sub()
                Using New CoreSession()
                    CurrentSession.Persist(NewSample("twice"))
                    CurrentSession.Flush()
                End Using
            End Sub)

        Using New CoreSession()
            Assert.Equal(0, CurrentSession.Query(Of Sample)().Count(Function(s) s.Name = "undone"))
            Assert.Equal(1, CurrentSession.Query(Of Sample)().Count(Function(s) s.Name = "twice"))
        End Using
    End Sub

End Class
