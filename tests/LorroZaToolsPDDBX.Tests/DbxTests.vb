Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports log4net.Appender
Imports Sydatra.Core.CLI

' Tests of the install tool's rules through its own DBX and DAL, against the SQL Server stand-in
' (stubs/SqlServer, which hands everything on to PostgreSQL). The stand-in must run: stubs/SqlServer/db.sh start.
' One class: DBX keeps its state in shared fields and sets the process exit code.
Public Class DbxTests
    Implements IDisposable

    ''' <summary>
    ''' Every test uses this one database name. The constructor and Dispose both drop it, and xUnit
    ''' makes a new instance per test, so each test starts and ends without it.
    ''' </summary>
    Private Const DbName As String = "PDDBXTests"
    ''' <summary>
    ''' When SQLSERVER_PORT is unset, If falls back to 1433. The same port goes into the DAL's
    ''' connection strings and into the tool's /sv switch, so the test and the tool reach the same
    ''' server.
    ''' </summary>
    Private Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")
    ''' <summary>
    ''' Holds every log4net event in memory, so a test reads what the tool logged. It is cleared
    ''' before each call that a test inspects, so old messages never match.
    ''' </summary>
    Private Shared ReadOnly Memory As New MemoryAppender()

    Shared Sub New()
        ' Runs once, in the shared constructor, before any test instance exists, so the tool's own
        ' logging reaches Memory from the first run.
        log4net.Config.BasicConfigurator.Configure(Memory)
    End Sub

    Public Sub New()
        ' Clears away a database that an earlier, aborted run may have left, so the tests that
        ' expect "does not exist" or an install see none.
        DropDatabase()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after every test, whether its asserts passed or threw.
        DropDatabase()
    End Sub

    Private Shared Function ConnectionString(db As String) As String
        ' The db argument picks the catalog: "master" to create and drop, DbName to work inside
        ' the test database. The sa credentials match the /un and /pw switches that Run passes.
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=sa;Encrypt=False", Port, db)
    End Function

    Private Shared Sub DropDatabase()
        Dim master As New DAL(ConnectionString("master"))
        ' Pooled connections to the test database can keep it in use and block the drop, so every
        ' pool is emptied first.
        SqlConnection.ClearAllPools()
        ' Checked first, so a test that already dropped the database, or never made one, passes
        ' through.
        If master.DatabaseExists(DbName) Then master.DropDatabase(DbName)
    End Sub

    ''' <summary>
    ''' A database as an older version of the program left it: one settings table holding its version.
    ''' </summary>
    Private Shared Sub CreateDatabase(version As String)
        ' Created through master, since the test database does not exist yet.
        Call New DAL(ConnectionString("master")).CreateDatabase(DbName)
        ' Nothing leaves the database without tables, which the tool reports as empty.
        If version Is Nothing Then Return
        Dim target As New DAL(ConnectionString(DbName))
        ' The table keeps only the three columns that the version lookup needs.
        target.ExecuteNonQuery("CREATE TABLE [App_Setting] ([SettingId] NVARCHAR(100), [CurrentValue] NVARCHAR(100), [DefaultValue] NVARCHAR(100))")
        target.ExecuteNonQuery("INSERT INTO [App_Setting] ([SettingId], [DefaultValue]) VALUES ('database.version', @ver)", New SqlParameter("@ver", version))
    End Sub

    ''' <summary>
    ''' Runs the tool quietly on the test database; returns what it logged.
    ''' </summary>
    Private Shared Function Run(ParamArray switches As String()) As String()
        ' Drops the previous call's events, so the returned log holds this run's messages only.
        Memory.Clear()
        ' DBX sets the process exit code. Resetting it keeps an earlier failure's code from
        ' satisfying a later assert.
        Environment.ExitCode = 0
        DBX.Execute(New YACLParser(switches.Concat({"/q", "/sv:127.0.0.1," & Port, "/un:sa", "/pw:sa", "/db:" & DbName}).ToArray()))
        ' RenderedMessage is each event's formatted text, and the asserts compare it whole against
        ' the array's entries.
        Return Memory.GetEvents().Select(Function(e) e.RenderedMessage).ToArray()
    End Function

    <Fact>
    Public Sub InstallOrUpgradeIsRefusedWhereTheDatabaseDoesNotFit()
        ' The switch clash is refused before any database is looked at, with exit code 1.
        Assert.Contains("Cannot use /install and /upgrade together.", Run("/install", "/upgrade"))
        Assert.Equal(1, Environment.ExitCode)

        Assert.Contains("Database [PDDBXTests] does not exist.", Run("/upgrade"))

        CreateDatabase(Nothing)
        ' A database that exists but has no settings table counts as empty for /upgrade.
        Assert.Contains("Database [PDDBXTests] is empty.", Run("/upgrade"))
        Assert.Equal(1, Environment.ExitCode)

        ' Dropped first, since CreateDatabase makes the database from master and would meet the
        ' empty one.
        DropDatabase()
        CreateDatabase("6.0.0.0")
        Assert.Contains("Database [PDDBXTests] must be empty.", Run("/install"))
        Assert.Equal(1, Environment.ExitCode)
    End Sub

    <Fact>
    Public Sub WithoutSwitchesAMissingDatabaseIsInstalledAndAFilledOneUpgraded()
        ' With no switches and no database, the tool chooses to install.
        Assert.Contains("Installing database [PDDBXTests] ...", Run())
        ' A failed install drops the database it created.
        Assert.False(New DAL(ConnectionString("master")).DatabaseExists(DbName))

        CreateDatabase("5.0.0.0")
        Dim log = Run()
        Assert.DoesNotContain("Installing database [PDDBXTests] ...", log)
        ' A database with a version is upgraded instead, and the version read from its settings
        ' table is reported.
        Assert.Contains("Current database version: 5.0.0.0", log)
    End Sub

    <Fact>
    Public Sub OnlyVersionsFromTheOldestUpgradableToThisToolsOwnAreUpgraded()
        CreateDatabase("5.0.0.0")
        Dim log = Run("/upgrade")
        Assert.Contains("Database version 5.0.0.0 is not supported.", log)
        Assert.Contains("Must be at least version 5.3.0.80 to upgrade.", log)
        Assert.Equal(3, Environment.ExitCode)

        DropDatabase()
        CreateDatabase("999.0.0.0")
        ' A version above the tool's own is refused with the same code 3.
        Assert.Contains("You may need to use a newer version of this tool.", Run("/upgrade"))
        Assert.Equal(3, Environment.ExitCode)
    End Sub

    <Fact>
    Public Sub ScriptsRunInBatchesEndingInGo()
        CreateDatabase(Nothing)
        Dim target As New DAL(ConnectionString(DbName))

        Memory.Clear()
        ' Batches end at lines reading GO in any case with surrounding spaces, as "go" and "  GO
        ' " show. A "-- INFO:" line is logged as the text after its prefix, and a comment after
        ' the last GO makes no batch.
        target.ExecuteScript("Test", String.Join(vbLf,
            "-- INFO: Creating the table", "CREATE TABLE [T] ([a] INT)", "go",
            "-- a comment", "INSERT INTO [T] ([a]) VALUES (1)", "  GO  ", "-- trailing comment"))
        ' A count of 1 reads as true, showing that the second batch ran against the table the
        ' first one created.
        Assert.True(target.QueryBoolean("SELECT COUNT(*) FROM [T]"))
        Dim events = Memory.GetEvents()
        Assert.Contains(events, Function(e) e.RenderedMessage = "Creating the table")
        Assert.DoesNotContain(events, Function(e) e.RenderedMessage.Contains("INFO:"))

        ' Statements left after the last GO make the script throw, and the message names the
        ' script by its first argument.
        Dim ex = Assert.Throws(Of InvalidOperationException)(
            Sub() target.ExecuteScript("Test", "SELECT 1" & vbLf & "GO" & vbLf & "SELECT 2"))
        Assert.Equal("Missing 'GO' in Test script.", ex.Message)
    End Sub

    <Fact>
    Public Sub ANewDatabaseIsInstalledWithEveryObjectAtThisToolsVersion()
        TestDatabase.Install(DbName)

        Dim target As New DAL(ConnectionString(DbName))
        Assert.Equal(Main.GetVersion().ToString(), target.GetDatabaseVersion())
        ' The Object table holds one row per object element of DbxObject's document.
        Assert.Equal(DbxObject.LoadDocument().Root.Elements("object").Count(), CInt(target.ExecuteScalar("SELECT COUNT(*) FROM [dbo].[Object]")))
    End Sub

    <Fact>
    Public Sub AnOlderDatabaseIsUpgradedWithTheObjectsItLacks()
        TestDatabase.Install(DbName)
        ' As a database of 6.2.0.0 that has no function GetTheme yet, its built-in theme no colours, and its settings table
        ' (v1) DisplayValue as a plain column, one setting encrypted.
        Dim target As New DAL(ConnectionString(DbName))
        target.SetDatabaseVersion("6.2.0.0")
        ' Both the function and its row in Object go, so the upgrade sees the function as missing
        ' and adds it at v1.
        target.ExecuteNonQuery("DROP FUNCTION [dbo].[GetTheme]")
        target.ExecuteNonQuery("DELETE FROM [dbo].[Object] WHERE [Name] = 'GetTheme'")
        target.ExecuteNonQuery("UPDATE [dbo].[Theme] SET [ColorValues] = NULL, [BackupValues] = NULL")
        target.ExecuteNonQuery("ALTER TABLE [dbo].[System_Setting] DROP COLUMN [DisplayValue]")
        target.ExecuteNonQuery("ALTER TABLE [dbo].[System_Setting] ADD [DisplayValue] NVARCHAR(MAX) NULL")
        ' Recording version 1 makes the upgrade take System_Setting to v2.
        target.ExecuteNonQuery("UPDATE [dbo].[Object] SET [Version] = 1 WHERE [Name] = 'System_Setting'")
        ' Marking support.url as encrypted lets the v2 DisplayValue be checked as masked.
        target.ExecuteNonQuery("UPDATE [dbo].[System_Setting] SET [IsEncrypted] = 1, [CurrentValue] = 'x' WHERE [SettingId] = 'support.url'")

        Dim output As String = Nothing
        ' TestDatabase.Run returns the exit code and hands the log back through output; 0 is
        ' success.
        Assert.Equal(0, TestDatabase.Run(DbName, "/upgrade", output))
        Assert.Contains("Adding Function GetTheme v1 ...", output)
        Assert.Contains("Upgrading Table System_Setting to v2 ...", output)
        Assert.Contains("Database [PDDBXTests] successfully upgraded.", output)
        Assert.Equal(Main.GetVersion().ToString(), target.GetDatabaseVersion())
        Assert.True(target.QueryBoolean("SELECT COUNT(*) FROM [dbo].[Object] WHERE [Name] = 'GetTheme'"))
        ' The upgrade refills the default theme's colours that were nulled above.
        Assert.Equal("accent:var(--brand-2);primary:var(--brand-1);", target.ExecuteScalar("SELECT [ColorValues] FROM [dbo].[Theme] WHERE [CustomID] = 'theme.default'"))
        Const Shown = "SELECT [DisplayValue] FROM [dbo].[System_Setting] WHERE [SettingId] = @id"
        Assert.Equal("50", target.ExecuteScalar(Shown, New SqlParameter("@id", "core.query.page.size")))
        ' An unencrypted setting shows its value, and the encrypted one shows eight asterisks.
        Assert.Equal("********", target.ExecuteScalar(Shown, New SqlParameter("@id", "support.url")))
    End Sub

    <Fact>
    Public Sub HistoryListsTheObjectsByTypeWithTheirVersionsAndHistory()
        TestDatabase.Install(DbName)

        Dim output As String = Nothing
        Assert.Equal(0, TestDatabase.Run(DbName, "/history", output))
        ' Everything logged before "<Objects>" is cut off, so only the XML is parsed.
        Dim objects = XElement.Parse(output.Substring(output.IndexOf("<Objects>")))
        ' Distinct keeps first-appearance order, so this checks that objects come grouped by type
        ' in this order.
        Assert.Equal({"Schema", "Table", "View", "Function", "Procedure"}, objects.Elements().Select(Function(o) o.@type).Distinct().Take(5))
        Dim table = objects.Elements().Single(Function(o) o.@name = "Object")
        Assert.Equal({"Table", "1"}, {table.@type, table.@version})
        Assert.Equal("install", table.Element("History").Element("Entry").Element("Type").Value)
    End Sub

    <Fact>
    Public Sub AFailedUpgradeIsUndoneFromTheBackupTakenBeforeIt()
        TestDatabase.Install(DbName)
        ' A database of 6.2.0.0 that has lost the record of its function GetTheme and a setting: the upgrade seeds the
        ' setting again, then cannot add the function, which is there.
        Dim target As New DAL(ConnectionString(DbName))
        target.SetDatabaseVersion("6.2.0.0")
        target.ExecuteNonQuery("DELETE FROM [dbo].[Object] WHERE [Name] = 'GetTheme'")
        target.ExecuteNonQuery("DELETE FROM [dbo].[System_Setting] WHERE [SettingId] = 'support.url'")
        ' The test's own pooled connections could block the tool's backup and restore of this
        ' database.
        SqlConnection.ClearAllPools()

        Dim output As String = Nothing
        ' A failed upgrade exits with 1 after restoring from the backup it took.
        Assert.Equal(1, TestDatabase.Run(DbName, "/upgrade /backup", output))
        Assert.Contains("Failed to upgrade database.", output)
        Assert.Contains("Database [PDDBXTests] successfully restored.", output)
        Assert.Equal("6.2.0.0", target.GetDatabaseVersion())
        ' The setting that the upgrade seeded is gone again, so the restore undid the upgrade's
        ' writes, not just the version.
        Assert.False(target.QueryBoolean("SELECT COUNT(*) FROM [dbo].[System_Setting] WHERE [SettingId] = 'support.url'"))
        ' The path runs from after "Backup File: " to the next whitespace. Backslashes become
        ' forward slashes before the file is checked.
        Dim backup = Regex.Match(output, "Backup File: (\S+)").Groups(1).Value.Replace("\", "/")
        Assert.True(File.Exists(backup))
        ' Deleted so that backups do not collect between runs.
        File.Delete(backup)
    End Sub

End Class
