' Part of the stand-in for xsp4 (see Program.vb): the request as it crosses into the application's domain, and the answer back.
Imports System.Collections
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Hosting

<Serializable>
Public Class RequestData
    Public Method, Version, RawUrl, Path, Query, LocalAddress, RemoteAddress As String
    Public LocalPort, RemotePort As Integer
    Public Headers As String()()
    Public Body As Byte()
End Class

''' <summary>Lives in the application's domain (ApplicationHost.CreateApplicationHost) and runs each request through HttpRuntime.</summary>
Public Class AppHost
    Inherits MarshalByRefObject

    Public Sub New()
        HttpApplication.RegisterModule(GetType(FlushModule))
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Process(request As RequestData, channel As ResponseChannel)
        Dim worker As New WorkerRequest(request, channel)
        HttpRuntime.ProcessRequest(worker)
        worker.Done.WaitOne()
    End Sub
End Class

''' <summary>
''' Hands the request's method, path, query, headers and body to ASP.NET, and passes its status, headers and body on to the
''' client each time ASP.NET flushes them.
''' </summary>
Friend Class WorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly _request As RequestData
    Private ReadOnly _channel As ResponseChannel
    Private ReadOnly _body As New MemoryStream()
    Private _status As Integer = 200, _statusDescription As String = "OK", _started As Boolean
    Private ReadOnly _headers As New List(Of String())
    Public ReadOnly Done As New ManualResetEvent(False)

    Public Sub New(request As RequestData, channel As ResponseChannel)
        MyBase.New("", request.Query, TextWriter.Null)
        _request = request
        _channel = channel
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return _request.Method
    End Function

    Public Overrides Function GetHttpVersion() As String
        Return _request.Version
    End Function

    Public Overrides Function GetServerVariable(name As String) As String
        ' The listener frames the body for the client (its length, or chunks), so ASP.NET must not chunk it itself, as it
        ' does for HTTP/1.1 unless it runs behind a gateway such as this one.
        If name = "GATEWAY_INTERFACE" Then Return "CGI/1.1"
        Return MyBase.GetServerVariable(name)
    End Function

    Public Overrides Function IsClientConnected() As Boolean
        ' Once the answer is done the host lets the channel go.
        Return Not Done.WaitOne(0) AndAlso _channel.Connected
    End Function

    Public Overrides Function GetRawUrl() As String
        Return _request.RawUrl
    End Function

    Public Overrides Function GetUriPath() As String
        Return _request.Path
    End Function

    Public Overrides Function GetFilePath() As String
        Return _request.Path
    End Function

    Public Overrides Function GetPathInfo() As String
        Return ""
    End Function

    Public Overrides Function GetQueryString() As String
        Return _request.Query
    End Function

    Public Overrides Function GetQueryStringRawBytes() As Byte()
        Return Text.Encoding.ASCII.GetBytes(_request.Query)
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(name As String) As String
        Return _request.Headers.Where(Function(h) String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase)).Select(Function(h) h(1)).FirstOrDefault()
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return _request.Headers.Where(Function(h) GetKnownRequestHeaderIndex(h(0)) < 0).ToArray()
    End Function

    Public Overrides Function GetLocalAddress() As String
        Return _request.LocalAddress
    End Function

    Public Overrides Function GetLocalPort() As Integer
        Return _request.LocalPort
    End Function

    Public Overrides Function GetRemoteAddress() As String
        Return _request.RemoteAddress
    End Function

    Public Overrides Function GetRemotePort() As Integer
        Return _request.RemotePort
    End Function

    Public Overrides Function GetServerName() As String
        Dim host = GetKnownRequestHeader(HeaderHost)
        Return If(String.IsNullOrEmpty(host), _request.LocalAddress, host.Split(":"c)(0))
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _request.Body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function ReadEntityBody(buffer() As Byte, size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        _status = statusCode
        _statusDescription = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        _headers.Add({GetKnownResponseHeaderName(index), value})
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        _headers.Add({name, value})
    End Sub

    Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
        _body.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendResponseFromFile(filename As String, offset As Long, length As Long)
        Using file = IO.File.OpenRead(filename)
            file.Position = offset
            Dim buffer(CInt(If(length < 0, file.Length - offset, length)) - 1) As Byte
            file.Read(buffer, 0, buffer.Length)
            _body.Write(buffer, 0, buffer.Length)
        End Using
    End Sub

    Public Overrides Sub SendResponseFromFile(handle As IntPtr, offset As Long, length As Long)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub FlushResponse(finalFlush As Boolean)
        SyncLock _body
            If Not _started Then
                ' Flushed whole at the end, the body goes with its length; flushed before, it goes on as it comes.
                _channel.Start(_status, _statusDescription, _headers, If(finalFlush, _body.Length, -1))
                _started = True
            End If
            If _body.Length > 0 Then
                _channel.Write(_body.ToArray())
                _body.SetLength(0)
            End If
        End SyncLock
        If finalFlush Then Done.Set()
    End Sub

    ' ASP.NET closes the connection without EndOfRequest when the application fails to start.
    Public Overrides Sub CloseConnection()
        EndOfRequest()
    End Sub

    Public Overrides Sub EndOfRequest()
        FlushResponse(True)
    End Sub
End Class

''' <summary>
''' Mono's System.Web has no asynchronous flush (HttpResponseBase.BeginFlush throws NotImplementedException), which OWIN's
''' host for System.Web calls for every FlushAsync of the response body, e.g. SignalR's. Before each stage of OWIN's
''' pipeline runs, this module wraps the OWIN response body so that FlushAsync flushes synchronously, as the host allows.
''' </summary>
Public Class FlushModule
    Implements IHttpModule

    Public Sub Init(application As HttpApplication) Implements IHttpModule.Init
        ' OWIN's host makes the environment in its first stage's event and runs each later stage in that stage's event,
        ' after this module's handler (this module is registered first).
        Dim wrap As EventHandler =
            Sub()
                Dim environment = TryCast(application.Context.Items("owin.Environment"), IDictionary(Of String, Object))
                Dim body As Object = Nothing
                If environment IsNot Nothing AndAlso environment.TryGetValue("owin.ResponseBody", body) AndAlso TypeOf body IsNot SyncFlushStream Then
                    environment("owin.ResponseBody") = New SyncFlushStream(CType(body, Stream))
                End If
            End Sub
        AddHandler application.PostAuthenticateRequest, wrap
        AddHandler application.AuthorizeRequest, wrap
        AddHandler application.PostAuthorizeRequest, wrap
        AddHandler application.ResolveRequestCache, wrap
        AddHandler application.PostResolveRequestCache, wrap
        AddHandler application.MapRequestHandler, wrap
        AddHandler application.PostMapRequestHandler, wrap
        AddHandler application.AcquireRequestState, wrap
        AddHandler application.PostAcquireRequestState, wrap
        AddHandler application.PreRequestHandlerExecute, wrap
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub
End Class

''' <summary>A response body whose FlushAsync is its Flush.</summary>
Friend Class SyncFlushStream
    Inherits Stream

    Private ReadOnly _inner As Stream

    Public Sub New(inner As Stream)
        _inner = inner
    End Sub

    Public Overrides Function FlushAsync(cancellationToken As CancellationToken) As Task
        _inner.Flush()
        Return Task.FromResult(0)
    End Function

    Public Overrides Sub Flush()
        _inner.Flush()
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        _inner.Write(buffer, offset, count)
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Return _inner.Read(buffer, offset, count)
    End Function

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Return _inner.Seek(offset, origin)
    End Function

    Public Overrides Sub SetLength(value As Long)
        _inner.SetLength(value)
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return _inner.CanRead
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return _inner.CanSeek
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return _inner.CanWrite
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return _inner.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return _inner.Position
        End Get
        Set(value As Long)
            _inner.Position = value
        End Set
    End Property
End Class

