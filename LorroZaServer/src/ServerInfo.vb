' Reports host and database details: the machine's host name qualified with its DNS domain, that
' name joined with the application's virtual path, the operating system description, and the SQL
' Server database name, server and instance, and version. Host name and database name are worked
' out once under one shared lock and cached in shared fields for later calls. The SQL Server host
' and version are queried again on every call through the current session.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Threading
Imports Sydatra.Data
Imports NHibernate
Imports LorroZa.Core

Friend NotInheritable Class ServerInfo
    Private Shared ReadOnly Lock As New Object()
    Private Shared HostName As String
    Private Shared DatabaseName As String

    Friend Shared Function GetHostName() As String
        SyncLock Lock
            If HostName Is Nothing Then
                Try
                    HostName = Dns.GetHostName()
                Catch
                    ' If the DNS lookup throws, the local machine name is used instead.
                    HostName = Environment.MachineName
                End Try

                Dim domainName As String
                Try
                    domainName = IPGlobalProperties.GetIPGlobalProperties.DomainName
                Catch
                    domainName = Nothing
                End Try

                ' The host name is only qualified when a domain is known, e.g. host "web01" with
                ' domain "corp.local" becomes "web01.corp.local".
                If Not String.IsNullOrWhiteSpace(domainName) Then
                    domainName = "." & domainName

                    ' The suffix check ignores case, so a name that already reads
                    ' "WEB01.CORP.LOCAL" is left as it is rather than gaining the domain twice.
                    If Not HostName.EndsWith(domainName, StringComparison.OrdinalIgnoreCase) Then
                        HostName &= domainName
                    End If
                End If
            End If

            Return HostName
        End SyncLock
    End Function

    Friend Shared Function GetHostPath() As String
        If String.IsNullOrWhiteSpace(Application.VirtualPath) Then
            Return GetHostName()
        End If

        Return GetHostName() & Application.VirtualPath
    End Function

    Friend Shared Function GetHostVersion() As String
        Try
            Return String.Format("{0} {1}-bit", My.Computer.Info.OSFullName.Trim, If(Environment.Is64BitOperatingSystem, 64, 32))
        Catch
            Return String.Format("{0}", Environment.OSVersion.VersionString)
        End Try
    End Function

    Friend Shared Function GetSQLDatabaseName() As String
        SyncLock Lock
            If DatabaseName Is Nothing Then
                ' A session is opened so SessionManager has one bound to read the connection's
                ' database name from; the name is then cached and no session is opened again.
                Using s As New CoreSession()
                    DatabaseName = SessionManager.GetCurrentSession().Connection.Database
                End Using
            End If

            Return DatabaseName
        End SyncLock
    End Function

    Friend Shared Function GetSQLServerHost() As String
        Dim name As String = CurrentSession.CreateSQLQuery("SELECT CAST(SERVERPROPERTY('ServerName') AS NVARCHAR(250))", False).UniqueResult(Of String)()
        Dim instance As String = CurrentSession.CreateSQLQuery("SELECT CAST(SERVERPROPERTY('InstanceName') AS NVARCHAR(250))", False).UniqueResult(Of String)()

        ' SERVERPROPERTY('InstanceName') is NULL for a default instance, so only the server name
        ' is returned then; a named instance gives "name\instance".
        If String.IsNullOrWhiteSpace(instance) Then
            Return name
        End If

        Return String.Format("{0}\{1}", name, instance)
    End Function

    Friend Shared Function GetSQLServerVersion() As String
        ' Keeps only the first non-empty line of @@VERSION, then drops the word "Microsoft" and
        ' trims the result.
        Return CurrentSession.CreateSQLQuery("SELECT @@VERSION", False).UniqueResult(Of String).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0).Trim.Replace("Microsoft", String.Empty).Trim
    End Function
End Class
