' Stand-in for xsp4, which doesn't start on this Mono (Debian's mono-xsp4 looks for TLS types that Mono.Security no longer has).
' It takes xsp4's arguments (--address, --port, --root, --applications /vpath:path,...), listens with System.Net.HttpListener
' and hands every request to ASP.NET in the application's own domain (AppHost, WorkerRequest). That domain loads WebHost.exe by
' name: run it with its folder on MONO_PATH.
Imports System.Net
Imports System.Threading
Imports System.Web.Hosting

Module Program

    Private ReadOnly Apps As New List(Of Application)

    Function Main(args As String()) As Integer
        Dim address = "0.0.0.0", port = "8080", root = Directory.GetCurrentDirectory(), applications As String = Nothing
        For i = 0 To args.Length - 1
            Dim name = args(i), value As String = Nothing
            If name.Contains("=") Then
                value = name.Substring(name.IndexOf("="c) + 1)
                name = name.Substring(0, name.IndexOf("="c))
            ElseIf i + 1 < args.Length Then
                value = args(i + 1)
                i += 1
            End If
            Select Case name.ToLowerInvariant()
                Case "--address" : address = value
                Case "--port" : port = value
                Case "--root" : root = Path.GetFullPath(value)
                Case "--applications" : applications = value
                Case Else
                    Console.Error.WriteLine("Usage: WebHost.exe [--address IP] [--port N] [--root PATH] [--applications /vpath:path,...]")
                    Return 1
            End Select
        Next
        For Each spec In If(applications, "/:.").Split(","c)
            Dim colon = spec.IndexOf(":"c)
            Apps.Add(New Application(spec.Substring(0, colon).TrimEnd("/"c), Path.GetFullPath(Path.Combine(root, spec.Substring(colon + 1)))))
        Next
        Apps.Sort(Function(a, b) b.VirtualPath.Length.CompareTo(a.VirtualPath.Length))
        Try
            Apps.ForEach(Sub(app) app.Host())
        Catch ex As FileNotFoundException
            Console.Error.WriteLine("The application's domain can't load WebHost.exe: put its folder on MONO_PATH. " & ex.Message)
            Return 1
        End Try

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://" & If(address = "0.0.0.0", "+", address) & ":" & port & "/")
        listener.Start()
        Console.WriteLine("Listening on address: {0}, port: {1}, root directory: {2}", address, port, root)
        Do
            Dim context = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        Loop
    End Function

    Private Sub Serve(context As HttpListenerContext)
        Dim request = context.Request, response = context.Response
        Dim channel As ResponseChannel = Nothing
        Try
            Dim data As New RequestData With {
                .Method = request.HttpMethod,
                .Version = "HTTP/" & request.ProtocolVersion.ToString(),
                .RawUrl = request.RawUrl,
                .LocalAddress = request.LocalEndPoint.Address.ToString(), .LocalPort = request.LocalEndPoint.Port,
                .RemoteAddress = request.RemoteEndPoint.Address.ToString(), .RemotePort = request.RemoteEndPoint.Port}
            Dim query = data.RawUrl.IndexOf("?"c)
            data.Path = Uri.UnescapeDataString(If(query < 0, data.RawUrl, data.RawUrl.Substring(0, query)))
            data.Query = If(query < 0, "", data.RawUrl.Substring(query + 1))
            data.Headers = request.Headers.AllKeys.Select(Function(k) {k, request.Headers(k)}).ToArray()
            Using body As New MemoryStream()
                If request.HasEntityBody Then request.InputStream.CopyTo(body)
                data.Body = body.ToArray()
            End Using

            Dim app = Apps.FirstOrDefault(Function(a) a.VirtualPath = "" OrElse data.Path.Equals(a.VirtualPath, StringComparison.OrdinalIgnoreCase) OrElse
                                                      data.Path.StartsWith(a.VirtualPath & "/", StringComparison.OrdinalIgnoreCase))
            If app Is Nothing Then
                response.StatusCode = 404
                Return
            End If
            channel = New ResponseChannel(response)
            app.Process(data, channel)
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Try
                response.StatusCode = 500
            Catch
            End Try
        Finally
            If channel IsNot Nothing Then Runtime.Remoting.RemotingServices.Disconnect(channel)
            Try
                response.Close()
            Catch
            End Try
        End Try
    End Sub

End Module

''' <summary>One application of the host: its virtual and physical path, and the ASP.NET domain that serves it.</summary>
Friend Class Application
    Public ReadOnly VirtualPath As String, PhysicalPath As String
    Private _host As AppHost

    Public Sub New(virtualPath As String, physicalPath As String)
        Me.VirtualPath = virtualPath
        Me.PhysicalPath = physicalPath
    End Sub

    Public Sub Process(request As RequestData, channel As ResponseChannel)
        For attempt = 1 To 2
            Dim host = Me.Host()
            Try
                host.Process(request, channel)
                Return
            Catch ex As AppDomainUnloadedException When attempt = 1
                ' ASP.NET unloads the domain when the application restarts (bin or Web.config changed): make a new one.
                Interlocked.CompareExchange(_host, Nothing, host)
            End Try
        Next
    End Sub

    Public Function Host() As AppHost
        If _host Is Nothing Then
            _host = CType(ApplicationHost.CreateApplicationHost(GetType(AppHost), If(VirtualPath = "", "/", VirtualPath), PhysicalPath), AppHost)
        End If
        Return _host
    End Function
End Class


''' <summary>
''' The client's answer, which the application's domain writes through as ASP.NET flushes it: status and headers once, then
''' each part of the body as it comes. A body flushed whole at the end goes with its length; one flushed before goes chunked
''' (HTTP/1.1), so that a long answer such as SignalR's server-sent events reaches the client while it runs.
''' </summary>
Public Class ResponseChannel
    Inherits MarshalByRefObject

    Private ReadOnly _response As HttpListenerResponse
    Private _connected As Boolean = True

    Public Sub New(response As HttpListenerResponse)
        _response = response
    End Sub

    ' Lives as long as its request: Serve disconnects it when the request ends.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public ReadOnly Property Connected As Boolean
        Get
            Return _connected
        End Get
    End Property

    Public Sub Start(status As Integer, description As String, headers As List(Of String()), length As Long)
        _response.StatusCode = status
        _response.StatusDescription = description
        For Each header In headers
            Select Case header(0).ToLowerInvariant()
                Case "content-length", "transfer-encoding", "connection", "keep-alive", "date", "server"
                Case "content-type" : _response.ContentType = header(1)
                Case "location" : _response.RedirectLocation = header(1)
                Case Else : _response.Headers.Add(header(0), header(1))
            End Select
        Next
        If length >= 0 Then _response.ContentLength64 = length
    End Sub

    Public Sub Write(data As Byte())
        If Not _connected Then Return
        Try
            _response.OutputStream.Write(data, 0, data.Length)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
            ' The client went away; ASP.NET learns it through IsClientConnected.
            _connected = False
        End Try
    End Sub
End Class
