Imports Sydatra.Logging
Imports System.Data.SqlClient

Namespace CLI

    ''' <summary>
    ''' Represents a simplest connection string generator
    ''' </summary>
    Public NotInheritable Class ConnectionStringBuilder

        ''' <summary>
        ''' Gets or sets your application name
        ''' </summary>
        Public Property ApplicationName As String

        ''' <summary>
        ''' Gets or sets the SQL Server instance to use
        ''' </summary>
        Public Property DatabaseHost As String

        ''' <summary>
        ''' Gets or sets the database name
        ''' </summary>
        Public Property DatabaseName As String

        ''' <summary>
        ''' Gets or sets the SQL user name
        ''' </summary>
        Public Property UserName As String

        ''' <summary>
        ''' Gets or sets the SQL user password
        ''' </summary>
        Public Property UserPassword As String

        ''' <summary>
        ''' Check if using Windows Authentication
        ''' </summary>
        Public ReadOnly Property WindowsAuth As Boolean
            Get
                ' This must match the rule in GetConnectionString: a user name without a password
                ' also means Windows Authentication.
                Return String.IsNullOrWhiteSpace(UserName) OrElse
                       String.IsNullOrWhiteSpace(UserPassword)
            End Get
        End Property

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ConnectionStringBuilder" /> class
        ''' </summary>
        ''' <param name="appName">Your application name.</param>
        Public Sub New(appName As String)
            ApplicationName = appName
        End Sub

        ''' <summary>
        ''' Returns a connection string to the given database
        ''' </summary>
        ''' <param name="dbName">The optional database name to override the default.</param>
        ''' <returns>A connection string to the given database.</returns>
        Public Function GetConnectionString(Optional dbName As String = Nothing) As String
            ' The builder quotes values containing ";" or quotes, so a password is not able to
            ' break the string apart.
            Dim builder As New SqlConnectionStringBuilder()
            If Not String.IsNullOrWhiteSpace(ApplicationName) Then
                builder.ApplicationName = ApplicationName
            End If
            builder.DataSource = DatabaseHost
            ' dbName overrides DatabaseName only when it is not blank.
            If Not String.IsNullOrWhiteSpace(dbName) Then
                builder.InitialCatalog = dbName
            Else
                builder.InitialCatalog = DatabaseName
            End If
            ' If either credential is missing, both are ignored and integrated security is used.
            If String.IsNullOrWhiteSpace(UserName) OrElse String.IsNullOrWhiteSpace(UserPassword) Then
                builder.IntegratedSecurity = True
            Else
                builder.IntegratedSecurity = False
                builder.UserID = UserName
                builder.Password = UserPassword
            End If
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Initializes this instance with the given settings
        ''' </summary>
        ''' <param name="clp">The command line parameters parser to use.</param>
        ''' <param name="dbName">The default database name if not set.</param>
        Public Sub Init(clp As YACLParser, Optional dbName As String = Nothing)
            ' Switches sv, db, un and pw supply host, database, user and password. SQL
            ' authentication needs both un and pw.
            DatabaseHost = clp.GetString("sv", "(local)")
            DatabaseName = clp.GetString("db", dbName)
            UserName = clp.GetString("un", Nothing)
            UserPassword = clp.GetString("pw", Nothing)
        End Sub

        ''' <summary>
        ''' Prompts to the user for connection settings
        ''' </summary>
        Public Sub Prompt()
            Dim s As String = Command.ReadLine(False, "SQL Server Host or <ENTER> to use (local): ")
            If String.IsNullOrWhiteSpace(s) Then
                DatabaseHost = "(local)"
            Else
                DatabaseHost = s
            End If
            ' A blank user name clears both credentials, which selects Windows Authentication. The
            ' password is asked for only after a user name is given.
            s = Command.ReadLine(False, "SQL User Name or <ENTER> to use Windows Authentication: ")
            If String.IsNullOrWhiteSpace(s) Then
                UserName = Nothing
                UserPassword = Nothing
            Else
                UserName = s
                UserPassword = Command.ReadLine(True, "SQL User Password: ")
            End If
            ' With no current name there is no default to offer. A blank answer keeps the existing
            ' DatabaseName, even if that is blank.
            If String.IsNullOrWhiteSpace(DatabaseName) Then
                s = Command.ReadLine(True, "SQL Database Name: ")
            Else
                s = Command.ReadLine(False, "Database Name or <ENTER> to use [{0}]: ", DatabaseName)
            End If
            If Not String.IsNullOrWhiteSpace(s) Then
                DatabaseName = s
            End If
        End Sub

        ''' <summary>
        ''' Logs this instance settings
        ''' </summary>
        ''' <param name="log">The log to write.</param>
        Public Sub LogInfo(log As ILog)
            Console.WriteLine()
            ' The password is never logged, and the user name is logged only under SQL
            ' authentication.
            log.InfoFormat("SQL Server Host: {0}", DatabaseHost)
            If Not WindowsAuth Then log.InfoFormat("SQL Server User: {0}", UserName)
            log.InfoFormat("SQL Database Name: {0}", DatabaseName)
        End Sub

        ''' <summary>
        ''' Checks connectivity with current settings
        ''' </summary>
        ''' <param name="exception">On failure, the raised exception.</param>
        ''' <returns><see langword="true"/> on success or <see langword="false"/> on failure.</returns>
        Public Function TryConnect(ByRef exception As Exception) As Boolean
            ' The connection string is built outside the Try, so an error while building it
            ' propagates instead of returning False.
            Dim cs As String = GetConnectionString(Nothing)
            Try
                ' Using disposes the connection even when Open throws.
                Using cn As New SqlConnection(cs)
                    cn.Open()
                    cn.Close()
                End Using
            Catch ex As Exception
                ' Any exception is reported here. On success the ByRef argument is left unchanged.
                exception = ex
                Return False
            End Try
            Return True
        End Function

    End Class

End Namespace
