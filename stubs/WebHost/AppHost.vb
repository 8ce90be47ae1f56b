' Part of the stand-in for xsp4 (see Program.vb): the request as it crosses into the application's domain, and the answer back.
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting

<Serializable>
Public Class RequestData
    Public Method, Version, RawUrl, Path, Query, LocalAddress, RemoteAddress As String
    Public LocalPort, RemotePort As Integer
    Public Headers As String()()
    Public Body As Byte()
End Class

<Serializable>
Public Class ResponseData
    Public Status As Integer = 200
    Public StatusDescription As String = "OK"
    Public Headers As New List(Of String())
    Public Body As Byte()
End Class

''' <summary>Lives in the application's domain (ApplicationHost.CreateApplicationHost) and runs each request through HttpRuntime.</summary>
Public Class AppHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Process(request As RequestData) As ResponseData
        Dim worker As New WorkerRequest(request)
        HttpRuntime.ProcessRequest(worker)
        worker.Done.WaitOne()
        Return worker.Response
    End Function
End Class

''' <summary>Hands the request's method, path, query, headers and body to ASP.NET, and gathers its status, headers and body.</summary>
Friend Class WorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly _request As RequestData
    Private ReadOnly _body As New MemoryStream()
    Public ReadOnly Response As New ResponseData()
    Public ReadOnly Done As New ManualResetEvent(False)

    Public Sub New(request As RequestData)
        MyBase.New("", request.Query, TextWriter.Null)
        _request = request
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return _request.Method
    End Function

    Public Overrides Function GetHttpVersion() As String
        ' The host buffers the whole answer and sends it with its length, so ASP.NET must not chunk it (as it
        ' does for HTTP/1.1 when a handler flushes).
        Return "HTTP/1.0"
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
        Response.Status = statusCode
        Response.StatusDescription = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        Response.Headers.Add({GetKnownResponseHeaderName(index), value})
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Response.Headers.Add({name, value})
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
        If finalFlush Then EndOfRequest()
    End Sub

    ' ASP.NET closes the connection without EndOfRequest when the application fails to start.
    Public Overrides Sub CloseConnection()
        EndOfRequest()
    End Sub

    Public Overrides Sub EndOfRequest()
        If Response.Body Is Nothing Then Response.Body = _body.ToArray()
        Done.Set()
    End Sub
End Class

