Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Net.Sockets

''' <summary>
''' The web application as the README's start runs it: its database installed with PDDBX (here LorroZaWebAppTests
''' on the SQL Server stand-in, stubs/SqlServer/db.sh start), then LorroZa/src served by the web host on a free
''' port of 127.0.0.1 under the virtual directory /lorroza. The site is copied so that its Web.config names this database
''' and server. The administrator's initial password is changed once, as at the first sign-in, so that every test
''' starts from the same state and signs in for itself. Stopped when the tests end.
''' </summary>
Public NotInheritable Class WebApp
    Implements IDisposable

    Private Const DbName As String = "LorroZaWebAppTests"
    Public Const VirtualDirectory As String = "/lorroza"
    Public Const AdminPassword As String = "Admin-0123456789"
    Private ReadOnly Root As String = FindRoot()
    Private ReadOnly Site As String = Path.Combine(Path.GetTempPath(), DbName)
    Private ReadOnly Host As Process
    Public ReadOnly Url As String
    Friend Shared ReadOnly ConnectionString As String = TestDatabase.ConnectionString(DbName)

    Public Sub New()
        ' A new database each run: PDDBX installs only into a missing or empty one.
        TestDatabase.Install(DbName)
        If Directory.Exists(Site) Then Directory.Delete(Site, True)
        Run(Root, "cp", "-r LorroZa/src " & Site)
        Dim config = Path.Combine(Site, "Web.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("Data Source=127.0.0.1,1433;Initial Catalog=VELDEMEX;User ID=sa;Password=sa;Encrypt=False", ConnectionString))

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & VirtualDirectory
        Dim hostDir = Path.Combine(Root, "stubs/WebHost/bin/Debug/net48")
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" --address 127.0.0.1 --port {1} --root ""{2}"" --applications {3}:.", Path.Combine(hostDir, "WebHost.exe"), port, Site, VirtualDirectory)) With {.UseShellExecute = False}
        start.EnvironmentVariables("PATH") = Path.Combine(Root, "stubs/vbnc") & ":" & Environment.GetEnvironmentVariable("PATH")
        start.EnvironmentVariables("MONO_PATH") = hostDir
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Host = Process.Start(start)
        ' Application_Start runs with the first request.
        Dim until = DateTime.Now.AddMinutes(3)
        Do
            Try
                Request("/Shared/Account/LogIn", Nothing, New CookieContainer)
                Exit Do
            Catch ex As WebException When DateTime.Now < until
                Threading.Thread.Sleep(1000)
            End Try
        Loop

        ' Users for the tests, with the administrator's initial password ("admin", to be changed): one with a full
        ' licence and one with none, who can change the password but not sign in.
        AddUser("bea", 1)
        AddUser("ann", 0)
        Dim cookies As New CookieContainer
        Request("/Shared/Account/LogIn", "UserName=admin&Password=admin", cookies)
        If Request("/Shared/Account/PasswordChange", "Username=admin&OldPassword=admin&NewPassword=" & AdminPassword, cookies).StatusCode <> HttpStatusCode.Found Then
            Throw New InvalidOperationException("The administrator's password change failed.")
        End If
    End Sub

    ''' <summary>
    ''' The administrator, signed in anew.
    ''' </summary>
    Public Function SignIn() As CookieContainer
        Dim cookies As New CookieContainer
        Request("/Shared/Account/LogIn", "UserName=admin&Password=" & AdminPassword, cookies)
        Return cookies
    End Function

    Private Sub AddUser(name As String, licenseType As Integer)
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Dim cmd As New SqlCommand("INSERT INTO [dbo].[Identity] ([IdentityType], [Name], [Email], [IsApproved], [IsVerified], [IsPasswordChangeRequired], [LicenseType], [PropertiesXML], [CreatedBy], [CreatedDate]) " &
                                      "SELECT 0, @name, @email, 1, 1, 1, @license, [PropertiesXML], 'admin', GETDATE() FROM [dbo].[Identity] WHERE [Name] = 'admin';", con)
            cmd.Parameters.AddWithValue("@name", name)
            cmd.Parameters.AddWithValue("@email", name & "@example.test")
            cmd.Parameters.AddWithValue("@license", licenseType)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A browser's GET (form Nothing) or POST of a form (or, with its content type, a JSON body as the editors send it),
    ''' without following redirects.
    ''' </summary>
    Public Function Request(path As String, form As String, cookies As CookieContainer, Optional contentType As String = "application/x-www-form-urlencoded") As Response
        Dim req = CType(WebRequest.Create(Url & path), HttpWebRequest)
        req.AllowAutoRedirect = False
        req.Accept = "text/html, */*"
        req.CookieContainer = cookies
        req.Timeout = 300000
        If form IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = contentType
            Using w As New StreamWriter(req.GetRequestStream())
                w.Write(form)
            End Using
        End If
        Dim answer As WebResponse
        Try
            answer = req.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            answer = ex.Response
        End Try
        Using resp = CType(answer, HttpWebResponse), r As New StreamReader(resp.GetResponseStream())
            Return New Response With {.StatusCode = resp.StatusCode, .Location = resp.Headers("Location"), .Body = r.ReadToEnd()}
        End Using
    End Function

    ''' <summary>
    ''' A browser's upload: the file posted as multipart/form-data.
    ''' </summary>
    Public Function Upload(path As String, fileName As String, content As Byte(), cookies As CookieContainer) As Response
        Dim req = CType(WebRequest.Create(Url & path), HttpWebRequest)
        req.Method = "POST"
        req.CookieContainer = cookies
        Dim boundary = Guid.NewGuid().ToString("N")
        req.ContentType = "multipart/form-data; boundary=" & boundary
        Using s = req.GetRequestStream()
            Dim head = Text.Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            Dim tail = Text.Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
            s.Write(head, 0, head.Length)
            s.Write(content, 0, content.Length)
            s.Write(tail, 0, tail.Length)
        End Using
        Using resp = CType(req.GetResponse(), HttpWebResponse), r As New StreamReader(resp.GetResponseStream())
            Return New Response With {.StatusCode = resp.StatusCode, .Body = r.ReadToEnd()}
        End Using
    End Function

    ''' <summary>
    ''' A system setting's value in the site's database.
    ''' </summary>
    Public Function Setting(id As String) As String
        Using con As New SqlConnection(ConnectionString)
            con.Open()
            Dim cmd As New SqlCommand("SELECT COALESCE([CurrentValue], [DefaultValue]) FROM [dbo].[System_Setting] WHERE [SettingId] = @id;", con)
            cmd.Parameters.AddWithValue("@id", id)
            Return CStr(cmd.ExecuteScalar())
        End Using
    End Function

    Public Class Response
        Public StatusCode As HttpStatusCode
        Public Location As String
        Public Body As String
    End Class

    Private Shared Sub Run(dir As String, file As String, args As String)
        Using p = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .WorkingDirectory = dir})
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(file & " " & args & " failed: " & p.ExitCode)
        End Using
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "LorroZa.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Host.HasExited Then Host.Kill()
        Host.WaitForExit()
        Host.Dispose()
        Directory.Delete(Site, True)
    End Sub

End Class
