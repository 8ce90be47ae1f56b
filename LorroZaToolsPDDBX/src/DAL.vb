' Wraps ADO.NET access for one SQL Server connection string. Every query helper opens its own
' connection, runs a text command and closes it again. The scalar helpers turn a single-cell
' result into a Boolean, a string or a version string. Create and drop build their DDL on the
' server from a parameter. Embedded .sql scripts are split on GO lines and run batch by batch over
' one shared connection. Init ties the session factory to this connection string, and Shutdown
' closes that factory and clears the connection pools.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Logging
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Settings

Friend NotInheritable Class DAL

    '===========================================================================
    '	Class Constants
    '===========================================================================

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of DAL)()
    ''' <summary>
    ''' Nullable so the setting is read only on the first CreateCommand call; every later command on
    ''' this instance reuses the cached value.
    ''' </summary>
    Private CommandTimeout As Integer?
    Private ReadOnly ConnectionString As String

    '===========================================================================
    '	Class Constructor
    '===========================================================================

    Friend Sub New(dbcs As String)
        ' Every connection this instance creates uses this string, so a separate instance is
        ' needed for each database it talks to.
        ConnectionString = dbcs
    End Sub

    '===========================================================================
    '	Object Methods
    '===========================================================================

    Friend Function DatabaseEmpty() As Boolean
        ' must be run on master ...
        Dim sql = <![CDATA[
SELECT CASE WHEN NOT EXISTS (
SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA <> 'sys'
) THEN 1 ELSE 0 END;
]]>.Value

        ' The CASE yields 1 only when no table exists outside the sys schema, so a database with
        ' no user tables reads as empty (True).
        Return QueryBoolean(sql)
    End Function

    Friend Function DatabaseExists(dbName As String) As Boolean
        ' must be run on master ...
        Dim sql = <![CDATA[
SELECT CASE WHEN EXISTS (
SELECT * FROM sys.databases WHERE [name] = @name
) THEN 1 ELSE 0 END;
]]>.Value

        ' The name travels as a parameter and is compared against sys.databases, so it is never
        ' spliced into the SQL text.
        Return QueryBoolean(sql, New SqlParameter("@name", dbName))
    End Function

    Friend Sub CreateDatabase(dbName As String)
        If Log.IsDebugEnabled Then Log.DebugFormat("Creating database [{0}] ...", dbName)

        ' CREATE DATABASE cannot take the name as a parameter, so the server builds the statement
        ' with QUOTENAME and runs it with EXEC. QUOTENAME brackets the name and escapes any
        ' closing bracket inside it.
        Dim sql1 = <![CDATA[
DECLARE @sql NVARCHAR(MAX);
SET @sql = N'CREATE DATABASE ' + QUOTENAME(@dbname);
EXEC(@sql);
]]>.Value

        ' The CR/LF pair separates the ALTER DATABASE target from its SET clause, and the
        ' compatibility level is fixed at 110.
        Dim sql2 = <![CDATA[
DECLARE @sql NVARCHAR(MAX);
SET @sql = N'ALTER DATABASE ' + QUOTENAME(@dbname) + CHAR(13) + CHAR(10);
SET @sql = @sql + N'SET COMPATIBILITY_LEVEL = 110';
EXEC(@sql);
]]>.Value

        Try
            ' create and set compatibility level ...
            Using con = CreateConnection()
                con.Open()
                ' Both batches share one open connection and run in order. Each gets a new
                ' SqlParameter because a parameter object can belong to only one command's
                ' collection at a time.
                ExecuteNonQuery(con, sql1, New SqlParameter("@dbname", dbName))
                ExecuteNonQuery(con, sql2, New SqlParameter("@dbname", dbName))
                con.Close()
            End Using
        Catch
            Console.WriteLine()
            Log.Error("Failed to create database.")
            ' The bare Throw rethrows the original exception with its stack trace intact, after
            ' the failure has been logged.
            Throw
        End Try
    End Sub

    Friend Sub DropDatabase(dbName As String)
        If Log.IsDebugEnabled Then Log.DebugFormat("Dropping database [{0}] ...", dbName)

        ' drop ...
        Dim sql = <![CDATA[
DECLARE @sql NVARCHAR(MAX);
SET @sql = N'DROP DATABASE ' + QUOTENAME(@dbname);
EXEC(@sql);
]]>.Value

        Try
            ExecuteNonQuery(sql, New SqlParameter("@dbname", dbName))
        Catch
            Console.WriteLine()
            Log.Error("Failed to drop database.")
            Throw
        End Try
    End Sub

    Friend Sub DumpHistory()
        ' FOR XML PATH builds one Objects root with an Object element per row, carrying type, name
        ' and version as attributes and History nested as XML. The CASE sorts System, Schema,
        ' Table, View, Function, Procedure and then all other types, by name within each group.
        Dim sql = <![CDATA[
SELECT
	[Type] AS [@type],
	[Name] AS [@name],
	[Version] AS [@version],
	CAST([History] AS XML)
FROM [dbo].[Object]
ORDER BY CASE [Type]
	WHEN 'System' THEN 0
	WHEN 'Schema' THEN 1
	WHEN 'Table' THEN 2
	WHEN 'View' THEN 3
	WHEN 'Function' THEN 4
	WHEN 'Procedure' THEN 5
	ELSE 9 END, [Name]
FOR XML PATH('Object'), ROOT('Objects'), TYPE;
]]>.Value

        ' With no rows, FOR XML returns NULL, which ExecuteScalar maps to Nothing, and the If
        ' falls back to an empty Objects document. The Replace calls remove these exact namespace
        ' declaration strings from the text before it is parsed, so the printed XML omits them.
        Dim doc = XDocument.Parse(If(CStr(ExecuteScalar(sql)), "<Objects />") _
            .Replace("xmlns:s=""http://schemas.microsoft.com/2003/10/Serialization/""", String.Empty) _
            .Replace("xmlns:a=""http://schemas.microsoft.com/2003/10/Serialization/Arrays""", String.Empty) _
            .Replace("xmlns:x=""http://www.w3.org/2001/XMLSchema""", String.Empty) _
            .Replace("xmlns:i=""http://www.w3.org/2001/XMLSchema-instance""", String.Empty) _
            .Replace("xmlns=""http://schemas.datacontract.org/2004/07/LorroZa.Tools.PDDBX""", String.Empty))

        Console.WriteLine(doc.Format(True))
    End Sub

    Friend Function CreateConnection() As SqlConnection
        Return New SqlConnection(ConnectionString)
    End Function

    ''' <summary>
    ''' Does not open the connection; the caller owns both the connection and the returned command.
    ''' </summary>
    Friend Function CreateCommand(con As SqlConnection, sql As String, ParamArray args As SqlParameter()) As SqlCommand
        If Not CommandTimeout.HasValue Then
            ' The value is in seconds, and 120 is the default passed to the settings lookup.
            CommandTimeout = AppSettings.GetInteger("sql.command.timeout", 120)
        End If

        Dim cmd As New SqlCommand(sql, con)
        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = CommandTimeout.Value

        ' A ParamArray called with no arguments gives an empty array; Nothing arrives only when a
        ' caller passes it explicitly.
        If args IsNot Nothing Then
            For Each p In args
                cmd.Parameters.Add(p)
            Next
        End If

        Return cmd
    End Function

    Friend Sub ExecuteNonQuery(sql As String, ParamArray args As SqlParameter())
        Using con = CreateConnection()
            con.Open()
            ExecuteNonQuery(con, sql, args)
            con.Close()
        End Using
    End Sub

    Friend Sub ExecuteNonQuery(con As SqlConnection, sql As String, ParamArray args As SqlParameter())
        ' Blank SQL is silently skipped here, whereas ExecuteScalar throws for it.
        If String.IsNullOrWhiteSpace(sql) Then
            Return
        End If

        sql = sql.Trim()

        If Log.IsDebugEnabled Then
            Log.DebugFormat("[{0}]", sql)
        End If

        Try
            Using cmd = CreateCommand(con, sql, args)
                cmd.ExecuteNonQuery()
            End Using
        Catch
            ' The full statement is written to the log file on its own line before the original
            ' exception is rethrown.
            LogFile.ErrorFormat("Failed to execute SQL: [{0}{1}]", vbCrLf, sql)
            Throw
        End Try
    End Sub

    Friend Function ExecuteScalar(sql As String, ParamArray args As SqlParameter()) As Object
        If String.IsNullOrWhiteSpace(sql) Then
            Throw New ArgumentNullException("sql")
        End If

        sql = sql.Trim()

        If Log.IsDebugEnabled Then
            Log.DebugFormat("[{0}]", sql)
        End If

        Dim retv As Object = Nothing

        Try
            Using con = CreateConnection()
                con.Open()
                Using cmd = CreateCommand(con, sql, args)
                    retv = cmd.ExecuteScalar()
                End Using
                con.Close()
            End Using
        Catch
            LogFile.ErrorFormat("Failed to execute SQL: [{0}{1}]", vbCrLf, sql)
            Throw
        End Try

        ' A SQL NULL (DBNull) and an empty result set (Nothing) both become Nothing, so callers
        ' need to test only one case.
        If retv Is Nothing OrElse Convert.IsDBNull(retv) Then
            Return Nothing
        End If

        Return retv
    End Function

    Friend Function QueryBoolean(sql As String, ParamArray args As SqlParameter()) As Boolean
        Dim retv = ExecuteScalar(sql, args)

        If retv Is Nothing Then
            Return False
        End If

        ' The probe queries here return 1 or 0, so for example a result of 0 gives False.
        Return CInt(retv) = 1
    End Function

    Friend Function QueryString(sql As String, ParamArray args As SqlParameter()) As String
        Dim retv = ExecuteScalar(sql, args)

        If retv Is Nothing Then
            Return Nothing
        End If

        Return CStr(retv)
    End Function

    ''' <summary>
    ''' The quiet flag sends the progress line only to the log file. The script text comes from the
    ''' embedded resource named after the script with a .sql extension.
    ''' </summary>
    Friend Sub ExecuteScript(name As String, Optional quiet As Boolean = False)
        If quiet Then
            LogFile.InfoFormat("Execute Script: {0}", name)
        Else
            Log.InfoFormat("Execute Script: {0}", name)
        End If

        Me.ExecuteScript(name, LoadScript(name))
    End Sub

    Friend Sub ExecuteScript(name As String, script As String)
        ' All batches of a script run over this single connection.
        Using con = CreateConnection()
            con.Open()
            ExecuteScript(con, name, script)
            con.Close()
        End Using
    End Sub

    Friend Function GetDatabaseVersion() As String
        Dim sql = <![CDATA[
-- v5.3.0+
IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
    OBJECT_ID(N'[dbo].[GetVersion]') AND type IN (N'FN', N'IF', N'TF', N'FS', N'FT'))
    SELECT [dbo].[GetVersion]() AS [Value]
-- v5.1 to v5.2.X
ELSE IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
        OBJECT_ID('[App_Setting]') AND type in (N'U'))
    SELECT COALESCE([CurrentValue], [DefaultValue]) AS [Value]
    FROM [App_Setting]
    WHERE [SettingId] = @dbv
-- v5.0
ELSE IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
        OBJECT_ID('[System_App_Setting]') AND type in (N'U'))
    SELECT COALESCE([CurrentValue], [DefaultValue]) AS [Value]
    FROM [System_App_Setting]
    WHERE [SettingId] = @dbv
-- v4.1 to v4.5
ELSE IF EXISTS (SELECT * FROM sys.objects WHERE object_id =
        OBJECT_ID('[System_Entity_Attribute_Ref]') AND type in (N'U'))
    SELECT COALESCE(ea.[Value], ear.[DefaultValue]) AS [Value]
    FROM [System_Entity_Attribute_Ref] AS ear
    LEFT JOIN [System_Entity_Attribute] AS ea ON ea.[AttributeId] = ear.[AttributeId]
    WHERE ear.[Name] = @dbv
-- unknown
ELSE
    SELECT NULL AS [Value]
]]>.Value

        ' The blocks are tried from the newest schema layout to the oldest. Settings-table layouts
        ' look up the 'database.version' key passed as @dbv and prefer CurrentValue over
        ' DefaultValue. If no layout matches, the result is NULL, which becomes Nothing.
        Dim retv = ExecuteScalar(sql, New SqlParameter("@dbv", "database.version"))
        If retv Is Nothing Then
            Return Nothing
        End If

        ' ToString turns whichever scalar type the matching block returns into text.
        Return retv.ToString()
    End Function

    Friend Sub SetDatabaseVersion(ver As String)
        ' The version is stored as DefaultValue and CurrentValue is cleared, so a reader using
        ' COALESCE(CurrentValue, DefaultValue) sees the new version rather than an old override.
        Dim sql = <![CDATA[
UPDATE [dbo].[System_Setting]
SET [CurrentValue] = NULL, [DefaultValue] = @ver
WHERE [SettingId] = 'database.version'
]]>.Value

        Try
            ExecuteNonQuery(sql, New SqlParameter("@ver", ver))
        Catch
            Console.WriteLine()
            Log.Error("Failed to set database version.")
            Throw
        End Try
    End Sub

    Friend Sub Init()
        AssemblyLoader.Init()
        Element.RegisterKnownTypes()
        QueryConfiguration.Init()
        ' The session factory is bound to this instance's connection string, so sessions opened
        ' afterwards work against this database.
        SessionManager.InitFactory(ConnectionString)
    End Sub

    Friend Sub InitSystemSetting()
        ' SystemSetting.Init runs at most once per instance, inside a transaction. The flag is set
        ' only after the Using block completes, so if Init throws, the next call tries again.
        If Not SettingsInitialized Then
            Using tran As New CoreTransaction()
                SystemSetting.Init()
            End Using
            SettingsInitialized = True
        End If
    End Sub

    Private SettingsInitialized As Boolean

    Friend Function ObjectTableExists() As Boolean
        Dim sql = <![CDATA[
IF EXISTS (SELECT 1	FROM INFORMATION_SCHEMA.TABLES
    WHERE TABLE_SCHEMA = 'dbo' AND TABLE_NAME = 'Object')
    SELECT 1;
ELSE
    SELECT 0;
]]>.Value

        Dim v = ExecuteScalar(sql)
        If v Is Nothing Then
            Return False
        End If

        Return (CInt(v) = 1)
    End Function

    Friend Sub Shutdown()
        ' ClearAllPools empties every pool in the process, not just this connection string's, so
        ' no idle pooled connection keeps a database in use.
        SessionManager.CloseFactory()
        SqlConnection.ClearAllPools()
    End Sub

#Region " Private Methods "

    ''' <summary>
    ''' Tests use a trimmed, upper-case copy of each line, but the original line is what gets
    ''' appended. A comment starting with INFO: or WARN: is logged and not sent; other comments stay
    ''' in the batch. A line that is exactly GO, in any case, sends the batch gathered so far. The
    ''' go buffer holds the non-blank code lines seen since the last GO.
    ''' </summary>
    Private Sub ExecuteScript(con As SqlConnection, name As String, script As String)
        Dim sql As New StringBuilder()
        Dim go As New StringBuilder()

        Using reader As New StringReader(script)
            While True
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit While
                Dim s = line.Trim().ToUpper()

                If s.StartsWith("--") Then
                    s = s.Substring(2).Trim()
                    If s.StartsWith("INFO:") Then
                        Log.Info(GetLogMessage(line))
                    ElseIf s.StartsWith("WARN:") Then
                        Log.Warn(GetLogMessage(line))
                    Else
                        sql.AppendLine(line)
                    End If
                ElseIf s.Equals("GO") Then
                    If sql.Length > 0 Then
                        Dim str = sql.ToString().Trim()
                        If Not String.IsNullOrWhiteSpace(str) Then
                            Me.ExecuteNonQuery(con, str)
                        End If
                    End If
                    sql.Clear()
                    go.Clear()
                Else
                    sql.AppendLine(line)
                    If Not String.IsNullOrWhiteSpace(s) Then
                        go.AppendLine(s)
                    End If
                End If
            End While
        End Using

        ' Code after the last GO is never executed and raises this error instead, after the
        ' earlier batches have already run. For example, a script ending in "UPDATE t SET x = 1"
        ' with no GO after it fails here, while trailing comments or blank lines alone do not.
        If go.Length > 0 Then
            Throw New InvalidOperationException(String.Format("Missing 'GO' in {0} script.", name))
        End If
    End Sub

    Private Shared Function GetLogMessage(line As String) As String
        ' Returns the text after the first colon, for example "-- INFO: Adding index" gives
        ' "Adding index". The caller has already matched INFO: or WARN:, so the colon is present.
        Dim pos As Integer = line.IndexOf(":"c)
        Return line.Substring(pos + 1).Trim()
    End Function

    Private Shared Function LoadScript(name As String) As String
        ' For example, "Data" becomes "Data.sql", which is read from the resources associated with
        ' the DAL type.
        name = Path.ChangeExtension(name, ".sql")

        Using stream = ResourceLoader.GetStream(Of DAL)(name)
            Using reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

#End Region

End Class
