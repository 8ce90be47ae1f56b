' Tracks the exceptions currently being handled, with the innermost on top, each paired with a
' flag that asks for it to be rethrown. The stack is created lazily. Every read goes through Peek,
' which returns Nothing when the stack was never created or is empty, so those reads report no
' exception or False instead of throwing. Push and Pop must be paired by the caller.
Namespace Internals

    ''' <summary>
    ''' Maintains a stack of <see cref="ExceptionStack.ExceptionContext" /> instances.
    ''' </summary>
    Friend NotInheritable Class ExceptionStack
        Inherits Lazy(Of Stack(Of ExceptionStack.ExceptionContext))

        Friend NotInheritable Class ExceptionContext
            Friend ReadOnly Property [Exception] As Exception

            Friend Sub New(ByVal ex As Exception)
                Me.Exception = ex
            End Sub

            Friend Property ReThrow As Boolean
        End Class

        Friend Sub New()
            ' False selects Lazy's non-thread-safe mode, so the stack must be used from one thread
            ' at a time.
            MyBase.New(False)
        End Sub

        Friend Function Push(ByVal ex As Exception) As ExceptionContext
            Dim ctx As New ExceptionContext(ex)
            Value.Push(ctx)
            Return ctx
        End Function

        Friend Function Pop() As ExceptionContext
            Return Value.Pop
        End Function

        Friend Function GetActive() As Exception
            Dim ctx As ExceptionContext = Peek()
            If (ctx Is Nothing) Then Return Nothing
            Return ctx.Exception
        End Function

        Friend Function HasActive() As Boolean
            Dim ctx As ExceptionContext = Peek()
            If (ctx Is Nothing) Then Return False
            ' A context pushed with Nothing does not count as an active exception.
            Return (Not ctx.Exception Is Nothing)
        End Function

        Friend Function ReThrow() As Boolean
            Dim ctx As ExceptionContext = Peek()
            If (ctx Is Nothing) Then Return False
            Return ctx.ReThrow
        End Function

        ''' <summary>
        ''' Flags the innermost handled exception for rethrowing; calling this with no pushed
        ''' exception is a rule error that names the node's keyword.
        ''' </summary>
        Friend Sub ReThrow(ByVal node As TreeNode)
            Dim ctx As ExceptionContext = Peek()
            If (ctx Is Nothing) Then
                Throw New RuleException(node, My.Resources.ERR_RETHROW_INVALID, node.Keyword)
            End If
            ctx.ReThrow = True
        End Sub

        Private Function Peek() As ExceptionContext
            ' Checking IsValueCreated first avoids creating the stack just to find it empty.
            If Not IsValueCreated OrElse Value.Count = 0 Then
                Return Nothing
            End If
            Return Value.Peek()
        End Function

    End Class
End Namespace
