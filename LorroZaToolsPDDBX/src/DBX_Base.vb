' Shared helpers for derived database commands: InitConnections must run first, because it fills
' the connection-string builder and creates two data-access objects that every other helper uses.
' Most server-level permission and role checks, plus backup and restore, go through the connection
' to master. The db_owner check and the version stamp go through the target connection. Backup and
' restore build dynamic T-SQL from parameters, and the logging helpers record failures or aborts
' in Environment.ExitCode.
Imports System
Imports System.Data.SqlClient
Imports Sydatra.Core.CLI

''' <summary>
''' All fields are Shared, so every derived class in the process sees the same builder and the same
''' pair of connections.
''' </summary>
Friend MustInherit Class DBX_Base
    ''' <summary>
    ''' Connected to master. It runs the server-level checks and the backup and restore batches, so
    ''' no session of its own sits inside the database being restored.
    ''' </summary>
    Protected Shared MasterDAL As DAL
    ''' <summary>
    ''' Built with Nothing instead of "master". It runs IS_ROLEMEMBER, which answers for the
    ''' database the session is in.
    ''' </summary>
    Protected Shared TargetDAL As DAL
    Protected Shared ReadOnly CSB As New ConnectionStringBuilder("DBX")

    Protected Enum ExitCode
        OK = 0 ' the program exited successfully
        Exception = 1 ' an exception was thrown
        UserAborted = 2 ' the user aborted the program
        VersionNotSupported = 3
    End Enum

#Region "Helper Methods"
    ''' <summary>
    ''' Returns the path it wrote, which a caller can later hand to RestoreDatabase.
    ''' </summary>
    Protected Shared Function BackupDatabase() As String
        Dim backupFile As String = GetBackupFile()

        Console.WriteLine()
        Main.Log.InfoFormat("Backup File: {0}", backupFile)

        ' QUOTENAME brackets the database name, and REPLACE doubles each single quote so the path
        ' stays inside the literal. For example, a path containing O'B ends up as 'O''B'.
        ' COPY_ONLY leaves the regular backup sequence untouched, and FORMAT, INIT overwrite any
        ' existing media at that path.
        Const SQL As String =
"
DECLARE @sql NVARCHAR(MAX);
DECLARE @lf CHAR(2) = CHAR(13) + CHAR(10);

SET @sql = CONCAT('BACKUP DATABASE ', QUOTENAME(@db), @lf);
SET @sql = CONCAT(@sql, 'TO DISK = ''', REPLACE(@backupFile, '''', ''''''), '''', @lf);
SET @sql = CONCAT(@sql, 'WITH COPY_ONLY, FORMAT, INIT;');

EXEC (@sql);
"

        MasterDAL.ExecuteNonQuery(SQL, {
                                  New SqlClient.SqlParameter("@db", CSB.DatabaseName),
                                  New SqlClient.SqlParameter("@backupFile", backupFile)})

        Return backupFile
    End Function

    ''' <summary>
    ''' Builds the same kind of dynamic batch as BackupDatabase and runs it through the master
    ''' connection.
    ''' </summary>
    Protected Shared Sub RestoreDatabase(backupFile As String)
        Const SQL As String =
"
DECLARE @sql NVARCHAR(MAX);
DECLARE @lf CHAR(2) = CHAR(13) + CHAR(10);

SET @sql = CONCAT('RESTORE DATABASE ', QUOTENAME(@db), @lf);
SET @sql = CONCAT(@sql, 'FROM DISK = ''', REPLACE(@backupFile, '''', ''''''), ''';');

EXEC (@sql);
"

        MasterDAL.ExecuteNonQuery(SQL, {
                                  New SqlClient.SqlParameter("@db", CSB.DatabaseName),
                                  New SqlClient.SqlParameter("@backupFile", backupFile)})
    End Sub

    ''' <summary>
    ''' The checks run in order: access, then db_owner, then VIEW DEFINITION. The first failure
    ''' throws, and the message names the SQL login unless Windows authentication is in use. Access
    ''' is confirmed through master before IsDbOwner opens the target connection.
    ''' </summary>
    Protected Shared Function DatabaseEmpty() As Boolean
        If Not HasDatabaseAccess() Then
            If CSB.WindowsAuth Then
                Throw New Exception("The current user does not have access to the database.")
            Else
                Throw New Exception($"The user '{CSB.UserName}' does not have access to the database.")
            End If
        End If

        If Not IsDbOwner() Then
            If CSB.WindowsAuth Then
                Throw New Exception("The current user must be a member of the 'db_owner' database role.")
            Else
                Throw New Exception($"The user '{CSB.UserName}' must be a member of the 'db_owner' role.")
            End If
        End If

        If Not HasViewDefinition() Then
            Throw New Exception("The database permission 'VIEW DEFINITION' is required.")
        End If

        Return TargetDAL.DatabaseEmpty()
    End Function

    ''' <summary>
    ''' Throws rather than returning False when the login lacks VIEW ANY DATABASE.
    ''' </summary>
    Protected Shared Function DatabaseExists() As Boolean
        If Not HasViewAnyDatabase() Then
            Throw New Exception("The server permission 'VIEW ANY DATABASE' is required.")
        End If

        Return MasterDAL.DatabaseExists(CSB.DatabaseName)
    End Function

    ''' <summary>
    ''' HAS_PERMS_BY_NAME with NULL securable and class asks about a server-level permission.
    ''' </summary>
    Protected Shared Function HasCreateAnyDatabase() As Boolean
        Const SQL As String =
"
SELECT HAS_PERMS_BY_NAME(NULL, NULL, 'CREATE ANY DATABASE');
"

        Return MasterDAL.QueryBoolean(SQL)
    End Function

    Protected Shared Function HasDatabaseAccess() As Boolean
        Const SQL As String =
"
SELECT HAS_DBACCESS(@name);
"

        Dim ps As SqlClient.SqlParameter() =
            {New SqlClient.SqlParameter("@name", CSB.DatabaseName)}

        Return MasterDAL.QueryBoolean(SQL, ps)
    End Function

    Protected Shared Function HasDatabaseBackup() As Boolean
        Const SQL As String =
"
SELECT HAS_PERMS_BY_NAME(@name, 'DATABASE', 'BACKUP DATABASE');
"

        Dim ps As SqlClient.SqlParameter() =
            {New SqlClient.SqlParameter("@name", CSB.DatabaseName)}

        Return MasterDAL.QueryBoolean(SQL, ps)
    End Function

    ''' <summary>
    ''' GetBackupFile depends on this permission, because it calls xp_instance_regread.
    ''' </summary>
    Protected Shared Function HasRegistryRead() As Boolean
        Const SQL As String =
"
SELECT HAS_PERMS_BY_NAME('xp_instance_regread', 'OBJECT', 'EXECUTE');
"

        Return MasterDAL.QueryBoolean(SQL)
    End Function

    Protected Shared Function HasViewAnyDatabase() As Boolean
        Const SQL As String =
"
SELECT HAS_PERMS_BY_NAME(NULL, NULL, 'VIEW ANY DATABASE');
"

        Return MasterDAL.QueryBoolean(SQL)
    End Function

    Protected Shared Function HasViewDefinition() As Boolean
        Const SQL As String =
"
SELECT HAS_PERMS_BY_NAME(@name, 'DATABASE', 'VIEW DEFINITION');
"

        Dim ps As SqlClient.SqlParameter() =
            {New SqlClient.SqlParameter("@name", CSB.DatabaseName)}

        Return MasterDAL.QueryBoolean(SQL, ps)
    End Function

    Protected Shared Function IsDbCreator() As Boolean
        Const SQL As String =
"
SELECT IS_SRVROLEMEMBER('dbcreator');
"

        Return MasterDAL.QueryBoolean(SQL)
    End Function

    ''' <summary>
    ''' Runs on TargetDAL because IS_ROLEMEMBER checks membership in the current database.
    ''' </summary>
    Protected Shared Function IsDbOwner() As Boolean
        Const SQL As String =
"
SELECT IS_ROLEMEMBER('db_owner');
"

        Return TargetDAL.QueryBoolean(SQL)
    End Function

    Protected Shared Function IsSysAdmin() As Boolean
        Const SQL As String =
"
SELECT IS_SRVROLEMEMBER('sysadmin');
"

        Return MasterDAL.QueryBoolean(SQL)
    End Function

    ''' <summary>
    ''' Must run before any other helper here. When quiet is True, the prompt and the settings log
    ''' are skipped, and only the settings read by Init are used.
    ''' </summary>
    Protected Shared Sub InitConnections(clp As Sydatra.Core.CLI.YACLParser, quiet As Boolean)
        Const SETTINGS_NAME As String = "VELDEMEX"

        CSB.Init(clp, SETTINGS_NAME)

        If Not quiet Then
            CSB.Prompt()
            CSB.LogInfo(Main.Log)
        End If

        MasterDAL = New DAL(CSB.GetConnectionString("master"))
        TargetDAL = New DAL(CSB.GetConnectionString(Nothing))
    End Sub

    ''' <summary>
    ''' Only records the warning and exit code 2; the caller decides whether to stop.
    ''' </summary>
    Protected Shared Sub LogAbort(text As String)
        Console.WriteLine()
        Main.Log.Warn(text)

        Environment.ExitCode = ExitCode.UserAborted
    End Sub

    ''' <summary>
    ''' Writes the short message to the console and the full exception to the file log, then sets
    ''' exit code 1. Returning ex lets a caller write Throw LogException(ex).
    ''' </summary>
    Protected Shared Function LogException(ex As Exception, Optional text As String = Nothing) As Exception
        Console.WriteLine()
        Main.LogConsole.Error(ex.Message)

        Main.LogFile.Error(ex.Message, ex)

        If Not String.IsNullOrWhiteSpace(text) Then
            Console.WriteLine()
            Main.Log.Error(text)
        End If

        Environment.ExitCode = ExitCode.Exception

        Return ex
    End Function

    ''' <summary>
    ''' Stamps the target database with the running program's version.
    ''' </summary>
    Protected Shared Sub SetDatabaseVersion()
        TargetDAL.SetDatabaseVersion(Main.GetVersion().ToString())
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Reads the instance's default backup directory from the registry. 'no_output' keeps the
    ''' procedure from returning a result set, so the SELECT's row is the only one. The file name
    ''' appends the database name and a timestamp down to milliseconds.
    ''' </summary>
    Private Shared Function GetBackupFile() As String
        Const SQL As String =
"
DECLARE @backupDirectory NVARCHAR(4000);

EXECUTE [dbo].[xp_instance_regread] N'HKEY_LOCAL_MACHINE',
	N'SOFTWARE\Microsoft\MSSQLServer\MSSQLServer', N'BackupDirectory',
	@backupDirectory OUTPUT, 'no_output';

SELECT CONCAT(@backupDirectory, '\', @db, FORMAT(GETDATE(), '_yyyyMMdd_HHmmss_fff'),'.bak');
"

        Return MasterDAL.QueryString(SQL, New SqlClient.SqlParameter() _
            {New SqlClient.SqlParameter("@db", CSB.DatabaseName)})
    End Function
#End Region

End Class
