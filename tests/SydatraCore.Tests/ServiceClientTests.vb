Imports Sydatra.Services

Public Class ServiceClientTests

    ''' <summary>
    ''' The service contract that EchoClient reaches through ServiceClient's Invoke.
    ''' </summary>
    Public Interface IEchoService
        Function Echo(text As String) As ServiceResponse(Of String)
    End Interface

    Public Class EchoService
        Implements IEchoService

        Public Function Echo(text As String) As ServiceResponse(Of String) Implements IEchoService.Echo
            ' A null text makes the service fail, which gives the second test its failure path.
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            Return New ServiceResponse(Of String)(text)
        End Function
    End Class

    Private NotInheritable Class EchoClient
        Inherits ServiceClient(Of IEchoService)

        Public Function Echo(text As String) As ServiceResponse(Of String)
            ' Invoke receives a lambda that gets an IEchoService and returns that service's
            ' response.
            Return Invoke(Function(svc) svc.Echo(text))
        End Function
    End Class

    Shared Sub New()
        ' The shared constructor maps the interface to EchoService before any test in the class
        ' builds a client.
        ServiceLocator.RegisterService(GetType(IEchoService), GetType(EchoService))
    End Sub

    <Fact>
    Public Sub ClientReachesItsServiceInProcess()
        Assert.Equal("hi", New EchoClient().Echo("hi").Data)
    End Sub

    <Fact>
    Public Sub FailureBecomesErrorResponseOnlyWhenAHandlerClaimsIt()
        Dim client As New EchoClient()
        ' With no ExceptionHandler set, the service's exception reaches the caller unchanged.
        Assert.Throws(Of ArgumentNullException)(Function() client.Echo(Nothing))

        ' The handler returns True only for ArgumentNullException, so that failure is turned into
        ' a response. ArgumentNullException's message names the parameter, which is why "text" is
        ' expected in it.
        client.ExceptionHandler = Function(ex) TypeOf ex Is ArgumentNullException
        Dim resp = client.Echo(Nothing)
        Assert.True(resp.Error.IsException)
        Assert.Contains("text", resp.Error.Message)
    End Sub

End Class
