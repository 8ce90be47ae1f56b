' Base classes for client wrappers around a service contract. Invoke resolves an implementation of
' TContract through ServiceLocator and runs the caller's operation on it. On failure it asks the
' instance ExceptionHandler, then the shared GlobalExceptionHandler, whether to turn the exception
' into an error response; if neither returns True, the exception is rethrown. ServiceHost is
' shared by every client and feeds the net.tcp address that ServiceURI builds.
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Public MustInherit Class ServiceClient : Implements IServiceClient

    Private Shared _serviceHost As String

    Public Shared Property ServiceHost As String
        Set(ByVal value As String)

            _serviceHost = value

        End Set
        Get

            ' An unset, empty or whitespace host falls back to localhost, so ServiceURI always has
            ' a host part.
            If String.IsNullOrWhiteSpace(_serviceHost) Then
                Return "localhost"
            End If

            Return _serviceHost

        End Get
    End Property

    ''' <summary> Allows the user to initialize a global handler for exceptions </summary>
    Public Shared Property GlobalExceptionHandler As Func(Of Exception, Boolean)

    ''' <summary> Allows the user to override the global handler </summary>
    Public Property ExceptionHandler As Func(Of Exception, Boolean) Implements IServiceClient.ExceptionHandler

    Protected Sub New()
    End Sub

End Class

Public MustInherit Class ServiceClient(Of TContract) : Inherits ServiceClient

    Private Const WCF As Boolean = False

    Protected ReadOnly Property Contract As Type
        Get
            Return GetType(TContract)
        End Get
    End Property

    Protected Sub New()
    End Sub

    Protected Overridable ReadOnly Property ServiceURI As String
        Get
            Return $"net.tcp://{ServiceHost}/{Contract.FullName}"
        End Get
    End Property

    Protected Function Invoke(Of TResponse As ServiceResponse)(ByVal operation As Func(Of TContract, TResponse)) As TResponse

        Dim Proxy As ICommunicationObject = Nothing
        Dim ChannelFactory As ChannelFactory(Of TContract) = Nothing
        Dim Instance As TContract = Nothing

        Try
            Instance = ServiceLocator.GetService(Of TContract)()
            Return operation.Invoke(Instance)
        Catch ex As Exception
            If Proxy IsNot Nothing Then Proxy.Abort()
            If ChannelFactory IsNot Nothing Then ChannelFactory.Abort()

            ' The per-instance handler is asked first, and a True result stops the global handler
            ' from running.
            If ExceptionHandler IsNot Nothing AndAlso ExceptionHandler.Invoke(ex) Then
                Return CreateResponse(Of TResponse)(ex)
            End If

            If GlobalExceptionHandler IsNot Nothing AndAlso GlobalExceptionHandler.Invoke(ex) Then
                Return CreateResponse(Of TResponse)(ex)
            End If

            ' Rethrowing keeps the original stack trace when no handler claims the exception.
            Throw
        End Try

    End Function

    Private Function CreateChannelFactory() As ChannelFactory(Of TContract)

        Dim Binding = New NetTcpBinding(SecurityMode.Transport)

        Binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows
        Return New ChannelFactory(Of TContract)(CType(Binding, Channels.Binding), ServiceURI)

    End Function

    Private Shared Function CreateResponse(Of TResponse As ServiceResponse)(ByVal ex As Exception) As TResponse
        Dim err As New ServiceError(-1, ex.Message)
        ' Builds the error response with code -1, which ServiceError.IsException treats as an
        ' exception.
        Return DirectCast(ServiceResponse.Create(GetType(TResponse), err), TResponse)
    End Function

End Class
