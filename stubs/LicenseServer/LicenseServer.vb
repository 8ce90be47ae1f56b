' Stand-in for the licence server that the Elixir client (LorroZa.Core.Elixir.ElixirClient) calls, which can't be
' had. It answers every request (inquire, issue, confirm, statistics, and the links the user follows) with 403 Forbidden:
' it issues no licence and takes no key, so the program runs unlicensed.
' Usage: mono LicenseServer.exe [URL], URL being the licensing settings' ServerURL (PDDBX's Data.sql seeds
' http://127.0.0.1:8090/site/plugins/elixir/v1); it listens on that URL's host and port.
Imports System.Net
Imports System.Text
Imports System.Threading

Public NotInheritable Class LicenseServer
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener()

    Public Sub New(url As String)
        Listener.Prefixes.Add(New Uri(url).GetLeftPart(UriPartial.Authority) & "/")
        Listener.Start()
        Listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ar As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = Listener.EndGetContext(ar)
            Listener.BeginGetContext(AddressOf Answer, Nothing)
        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            Return
        End Try
        Dim body As Byte() = Encoding.UTF8.GetBytes("Refused: this licence server stand-in issues no licences.")
        context.Response.StatusCode = 403
        context.Response.ContentType = "text/plain; charset=utf-8"
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

    Public Shared Sub Main(args As String())
        Dim url As String = If(args.Length > 0, args(0), "http://127.0.0.1:8090/site/plugins/elixir/v1")
        Using New LicenseServer(url)
            Console.WriteLine("Licence server stand-in refusing every request on {0}", url)
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

End Class
