Imports System.Management
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text

Imports Sydatra.Data

''' <summary>
''' Provides information about the host and the database server.
''' </summary>
Public NotInheritable Class ServerInfo
    ''' <summary>
    ''' Cached results. Both fields share one lock.
    ''' </summary>
    Private Shared HostCPU As String
    Private Shared _hostName As String
    Private Shared ReadOnly Lock As New Object

    ''' <summary>
    ''' Gets the fully qualified domain name of the given host.
    ''' </summary>
    ''' <param name="hostName">The host name to resolve.</param>
    ''' <returns>The fully qualified domain name, or the host name if it cannot be resolved.</returns>
    Public Shared Function GetFQDN(hostName As String) As String
        ' Any resolution failure is swallowed and the input is returned unchanged. A Nothing
        ' host name therefore returns Nothing.
        Try
            Dim entry As IPHostEntry = Dns.GetHostEntry(hostName)
            If entry IsNot Nothing Then
                Return entry.HostName
            End If
        Catch ex As Exception
        End Try
        Return hostName
    End Function

    ''' <summary>
    ''' Gets the name of the host processor.
    ''' </summary>
    Public Shared Function GetHostCPU() As String
        SyncLock Lock
            If HostCPU Is Nothing Then
                ' Only the first processor instance is read. A Nothing result is not cached,
                ' so the WMI query runs again on the next call.
                HostCPU = GetProperty("Win32_Processor", "Name")?.ToString()
            End If
            Return HostCPU
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the host name, including the domain name if any.
    ''' </summary>
    Public Shared Function GetHostName() As String
        SyncLock Lock
            ' Computed once per process and then returned from the cache.
            If _hostName Is Nothing Then
                Try
                    _hostName = Dns.GetHostName()
                Catch ex As Exception
                    ' Falls back to the local machine name when DNS lookup fails.
                    _hostName = Environment.MachineName
                End Try

                Dim domain As String
                Try
                    ' A failure here leaves the host name without a domain, rather than
                    ' throwing.
                    domain = IPGlobalProperties.GetIPGlobalProperties().DomainName
                Catch ex As Exception
                    domain = Nothing
                End Try

                If Not [String].IsNullOrWhiteSpace(domain) Then
                    domain = "." & domain
                    ' The domain is appended only if the host name does not already end with
                    ' it, ignoring case. For example, "web01" with "corp.example" gives
                    ' "web01.corp.example", and "WEB01.CORP.EXAMPLE" stays as it is.
                    If Not _hostName.EndsWith(domain, StringComparison.OrdinalIgnoreCase) Then
                        _hostName &= domain
                    End If
                End If
            End If
            Return _hostName
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the host name followed by the virtual application path.
    ''' </summary>
    Public Shared Function GetHostPath() As String
        If [String].IsNullOrWhiteSpace(Application.VirtualPath) Then
            Return GetHostName()
        Else
            ' VirtualPath is appended with no separator.
            Return GetHostName() & Application.VirtualPath
        End If
    End Function

    ''' <summary>
    ''' Gets the total physical memory of the host.
    ''' </summary>
    Public Shared Function GetHostPhysicalMemory() As ULong
        ' The value is in bytes.
        Return My.Computer.Info.TotalPhysicalMemory
    End Function

    ''' <summary>
    ''' Gets the operating system version of the host.
    ''' </summary>
    Public Shared Function GetHostVersion() As String
        Dim version As String = Nothing
        Try
            Dim sb As New StringBuilder
            ' For example, this yields "Microsoft Windows 7 Professional (Service Pack 1,
            ' 64-bit)", which the replacements below turn into "Windows 7 Professional (SP1,
            ' 64-bit)".
            sb.Append(My.Computer.Info.OSFullName.Trim())
            sb.Append(" (")
            Dim servicePack As String = Environment.OSVersion.ServicePack
            If Not [String].IsNullOrWhiteSpace(servicePack) Then
                sb.Append(servicePack)
                sb.Append(", ")
            End If
            sb.Append(If(Environment.Is64BitOperatingSystem, 64, 32))
            sb.Append("-bit")
            sb.Append(")")
            version = sb.ToString()
        Catch ex As Exception
            ' The fallback string goes through the same replacements below.
            version = [String].Format("{0}", Environment.OSVersion.VersionString)
        End Try
        version = version.Replace("Microsoft", [String].Empty).Trim()
        version = version.Replace("Service Pack ", "SP").Trim()
        Return version
    End Function

    ''' <summary>
    ''' Gets the fully qualified domain name of the database server.
    ''' </summary>
    Public Shared Function GetSQLServerFQDN() As String
        Return GetFQDN(GetSQLServerHost())
    End Function

    ''' <summary>
    ''' Gets the machine name of the database server.
    ''' </summary>
    Public Shared Function GetSQLServerHost() As String
        ' Needs an open current session. SERVERPROPERTY('MachineName') names the Windows host
        ' of the SQL Server instance.
        Return CurrentSession.CreateSQLQuery("SELECT CAST(SERVERPROPERTY('MachineName') AS NVARCHAR(250))", False).Result(Of String)()
    End Function

    ''' <summary>
    ''' Gets the instance name of the database server.
    ''' </summary>
    Public Shared Function GetSQLServerName() As String
        ' ServerName includes the instance name when one is set, as in "HOST\INSTANCE".
        Return CurrentSession.CreateSQLQuery("SELECT CAST(SERVERPROPERTY('ServerName') AS NVARCHAR(250))", False).Result(Of String)()
    End Function

    ''' <summary>
    ''' Gets the version of the database server.
    ''' </summary>
    Public Shared Function GetSQLServerVersion() As String
        ' @@VERSION spans several lines. Only the first line is kept, with "Microsoft"
        ' removed.
        Return CurrentSession.CreateSQLQuery("SELECT @@VERSION", False).Result(Of String)().Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0).Replace("Microsoft", [String].Empty).Trim()
    End Function

    ''' <summary>
    ''' Returns the property of the first WMI instance, or Nothing when the class has no
    ''' instances or the host has no WMI (only Windows has it). Both the collection and the class
    ''' are disposed.
    ''' </summary>
    Private Shared Function GetProperty(path As String, propertyName As String) As Object
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return Nothing
        Using mc As New ManagementClass(path)
            Using instances As ManagementObjectCollection = mc.GetInstances()
                For Each mo As ManagementObject In instances
                    Return mo.GetPropertyValue(propertyName)
                Next
            End Using
        End Using
        Return Nothing
    End Function
End Class
