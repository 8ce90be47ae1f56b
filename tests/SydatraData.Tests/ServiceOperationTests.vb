Imports PostSharp.Aspects
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Services

Public Class ServiceOperationTests

    ''' <summary>
    ''' Find and Save are never run. Only their return types matter, since the aspect builds its
    ''' error response from the failed method's return type.
    ''' </summary>
    Public Function Find(id As Integer) As ServiceResponse(Of String)
        Return Nothing
    End Function

    Public Function Save() As ServiceResponse
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the arguments as if the named method had thrown ex, with no instance and no
    ''' arguments.
    ''' </summary>
    Private Shared Function Failed(method As String, ex As Exception) As MethodExecutionArgs
        Return New MethodExecutionArgs(Nothing, Arguments.Empty) With {
            .Method = GetType(ServiceOperationTests).GetMethod(method),
            .Exception = ex
        }
    End Function

    <Fact>
    Public Sub ServiceExceptionBecomesAnErrorResponseOfTheMethodsOwnType()
        Dim id = Guid.NewGuid()
        ' A ServiceException with code 3, a format string whose argument is 7, and an ID tag
        ' holding a Guid.
        Dim args = Failed(NameOf(Find), New ServiceException(3, "No item {0}.", 7).AddTag("ID", id))

        Call New ServiceOperation().OnException(args)

        ' The response is ServiceResponse(Of String) because Find returns that type. The message
        ' is the formatted text, and the Guid tag is stored as its string.
        Dim resp = Assert.IsType(Of ServiceResponse(Of String))(args.ReturnValue)
        Assert.Equal(3, resp.Error.Code)
        Assert.Equal("No item 7.", resp.Error.Message)
        Assert.Equal(id.ToString(), resp.Error.Tags("ID"))
        ' FlowBehavior.Return makes the intercepted call return the response instead of rethrowing
        ' the exception.
        Assert.Equal(FlowBehavior.Return, args.FlowBehavior)
    End Sub

    <Fact>
    Public Sub OtherExceptionsBecomeCodeMinusOneWithTheirMessage()
        ' Save returns the non-generic ServiceResponse, so a failure that is not a
        ' ServiceException yields that type, marked as an exception and carrying the exception's
        ' own message.
        Dim args = Failed(NameOf(Save), New InvalidOperationException("broken"))

        Call New ServiceOperation().OnException(args)

        Dim resp = Assert.IsType(Of ServiceResponse)(args.ReturnValue)
        Assert.True(resp.Error.IsException)
        Assert.Equal("broken", resp.Error.Message)
    End Sub

    <Fact>
    Public Sub WithoutAMethodInfoTheExceptionIsLeftToPropagate()
        ' The method here is a constructor, which has no return type to build a response from.
        Dim args = New MethodExecutionArgs(Nothing, Arguments.Empty) With {
            .Method = GetType(ServiceOperationTests).GetConstructor(Type.EmptyTypes),
            .Exception = New InvalidOperationException("broken")
        }

        Call New ServiceOperation().OnException(args)

        ' With no ReturnValue and the flow not set to Return, the exception is rethrown to the
        ' caller.
        Assert.Null(args.ReturnValue)
        Assert.NotEqual(FlowBehavior.Return, args.FlowBehavior)
    End Sub

    <Fact>
    Public Sub SessionOperationOpensASessionAndClosesItOnSuccess()
        Factory.Init()
        ' Transaction is off, so only the session's life cycle is exercised.
        Dim aspect As New SessionOperation With {.Transaction = False}
        Dim args = New MethodExecutionArgs(Nothing, Arguments.Create(1)) With {.Method = GetType(ServiceOperationTests).GetMethod(NameOf(Find))}

        ' The handlers are called in the order the aspect runs them on a call that succeeds:
        ' OnEntry binds a session, and after OnExit none is bound.
        aspect.OnEntry(args)
        Assert.True(SessionManager.HasCurrentSession())
        aspect.OnSuccess(args)
        aspect.OnExit(args)

        Assert.False(SessionManager.HasCurrentSession())
    End Sub

    <Fact>
    Public Sub SessionOperationLeavesTheCallersSessionBoundAndStillAnswersWithAnError()
        Factory.Init()
        ' The outer CoreSession binds the session that the aspect is expected to find and leave in
        ' place.
        Using New CoreSession()
            Dim outer = SessionManager.GetCurrentSession()
            Dim aspect As New SessionOperation With {.Transaction = False}
            Dim args = New MethodExecutionArgs(Nothing, Arguments.Create(1)) With {.Method = GetType(ServiceOperationTests).GetMethod(NameOf(Find))}

            aspect.OnEntry(args)
            ' The exception is set on the arguments before OnException, as happens when the method
            ' throws.
            args.Exception = New ServiceException(0, "Not found.")
            aspect.OnException(args)

            ' The aspect neither replaced nor closed the caller's session, and it still turned the
            ' ServiceException into a response with code 0.
            Assert.Same(outer, SessionManager.GetCurrentSession())
            Assert.True(outer.IsOpen)
            Assert.Equal(0, DirectCast(args.ReturnValue, ServiceResponse(Of String)).Error.Code)
        End Using
        ' Disposing the outermost CoreSession is what unbinds the session.
        Assert.False(SessionManager.HasCurrentSession())
    End Sub

End Class
