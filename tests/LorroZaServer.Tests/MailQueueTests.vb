Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Sydatra.Core.Security
Imports LorroZa.Core.Notifications
Imports LorroZa.Services.Security

''' <summary>
''' The password reset request's mail, queued by the service and sent by the mail queue's task to an SMTP
''' server on loopback (Debian's python3-aiosmtpd, writing each message into a Maildir), or kept queued with
''' its error when the server can't be reached.
''' </summary>
Public Class MailQueueTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the operating system pick an unused loopback port. The listener is
    ''' stopped at once, so the SMTP server can take the port afterwards, or nothing listens on it
    ''' at all.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Points the seeded mail server settings (127.0.0.1) at the port and asks for a password reset for an
    ''' address that no account has: the service mails that address the seeded reset error message.
    ''' </summary>
    Private Shared Function RequestReset(port As Integer) As String
        ' A random local part makes the address unique, so this test's queued mail is told apart
        ' from any other queued mail by its recipient.
        Dim email = "nobody" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Using CurrentUser.AsSystem()
            Using New DataSession
                Dim settings = MailServerSettings.Load()
                ' The seeded settings must point at loopback, and only the port is changed, so the
                ' mail goes to whatever listens on that port.
                Assert.Equal("127.0.0.1", settings.Server)
                settings.Port = port
                settings.Save()
            End Using
            Dim resp = New PasswordServiceClient().RequestPasswordReset(email)
            Assert.False(resp.HasError, resp.Error?.Message)
        End Using
        Return email
    End Function

    ''' <summary>
    ''' Finds the queued request for the address, or Nothing once the queue has sent and removed it.
    ''' </summary>
    Private Shared Function Queued(email As String) As MailRequest
        Using New DataSession
            Return MailRequest.List().FirstOrDefault(Function(r) r.SendTo = email)
        End Using
    End Function

    <Fact>
    Public Sub AQueuedMailReachesTheSmtpServerAndLeavesTheQueue()
        Dim port = FreePort()
        Dim box = Path.Combine(Path.GetTempPath(), "lorroza-mail-" & Guid.NewGuid().ToString("N"))
        ' aiosmtpd listens on the free port, and its Mailbox handler stores each received message
        ' as a file in a Maildir at box.
        Dim args = String.Format("-m aiosmtpd -n -l 127.0.0.1:{0} -c aiosmtpd.handlers.Mailbox {1}", port, box)
        Using smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", args) With {.UseShellExecute = False})
            Try
                ' Polls for a TCP connection until the server accepts one, for up to 15 seconds,
                ' so the reset is not requested before the server can take mail.
                Assert.True(SpinWait.SpinUntil(Function()
                                                   Try
                                                       Using New TcpClient("127.0.0.1", port)
                                                       End Using
                                                       Return True
                                                   Catch ex As SocketException
                                                       Return False
                                                   End Try
                                               End Function, 15000), "The SMTP server did not start.")

                Dim email = RequestReset(port)

                ' A mail that another test left queued may arrive first: the queue's task sends every queued mail.
                Dim newDir = Path.Combine(box, "new")
                Dim text As String = Nothing
                Assert.True(SpinWait.SpinUntil(Function()
                                                   ' Maildir puts delivered messages in its new folder.
                                                   ' The one for this test is picked out by the
                                                   ' X-RcptTo header that carries the recipient.
                                                   text = If(Directory.Exists(newDir), Directory.GetFiles(newDir).Select(Function(f) File.ReadAllText(f)).FirstOrDefault(Function(t) t.Contains("X-RcptTo: " & email)), Nothing)
                                                   Return text IsNot Nothing
                                               End Function, 15000), "No mail arrived.")
                Assert.Contains("Subject: Password Reset", text)
                ' After sending, the request must leave the queue, which may lag behind the
                ' delivery, hence the separate wait.
                Assert.True(SpinWait.SpinUntil(Function() Queued(email) Is Nothing, 15000), "The sent mail stayed queued.")
            Finally
                ' The server is killed and its Maildir removed whether the assertions pass or
                ' fail.
                smtp.Kill()
                If Directory.Exists(box) Then Directory.Delete(box, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AMailTheServerCantTakeStaysQueuedWithItsError()
        ' Nothing listens on the free port, so each send attempt fails.
        Dim email = RequestReset(FreePort())

        Dim req As MailRequest = Nothing
        Assert.True(SpinWait.SpinUntil(Function()
                                           req = Queued(email)
                                           Return req IsNot Nothing AndAlso req.ErrorCount > 0
                                       End Function, 30000), "The failure was not stored.")
        ' The wait stops at the first stored failure, so the count is exactly one and the message
        ' and date are those of that attempt.
        Assert.Equal(1, req.ErrorCount)
        Assert.False(String.IsNullOrEmpty(req.ErrorMessage))
        Assert.NotNull(req.ErrorDate)
    End Sub

    <Fact>
    Public Sub TheMailSettingsAreLoadedWithoutTheirPasswordAndSavedBackWithIt()
        Using CurrentUser.AsUser("admin")
            Using New DataSession
                Dim settings = MailServerSettings.Load()
                settings.Password = "smtp-secret"
                settings.Save()
            End Using

            Dim loaded = New LorroZa.Services.Notifications.MailServiceClient().LoadSettings()
            Assert.False(loaded.HasError, loaded.Error?.Message)
            ' The loaded settings come back with an empty password. Saving them unchanged keeps
            ' the stored password, as the reload below shows.
            Assert.Equal(String.Empty, loaded.Data.Password)
            Assert.False(New LorroZa.Services.Notifications.MailServiceClient().SaveSettings(loaded.Data).HasError)
            Using New DataSession
                Assert.Equal("smtp-secret", MailServerSettings.Load().Password)
            End Using
        End Using
    End Sub

End Class
