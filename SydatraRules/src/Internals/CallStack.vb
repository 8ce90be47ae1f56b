Namespace Internals

    ''' <summary>
    ''' Maintains a stack of context-specific <see cref="CallStack.CallContext" />
    ''' instances, and provides support for fetching the value of a declared rule argument.
    ''' </summary>
    Friend NotInheritable Class CallStack
        Inherits Lazy(Of Stack(Of CallStack.CallContext))

        ''' <summary>
        ''' One entry per rule call, holding its id and its arguments wrapped in an ArgCollection.
        ''' </summary>
        Friend NotInheritable Class CallContext
            Friend ReadOnly ID As String
            Friend ReadOnly Args As ArgCollection

            Friend Sub New(ByVal id As String, ByVal args As TermCollection)
                Me.ID = id
                Me.Args = New ArgCollection(args)
            End Sub
        End Class

        Friend Sub New()
            ' Not thread-safe; the stack is created on the first Push.
            MyBase.New(False)
        End Sub

        ''' <summary>
        ''' Pushes a new <see cref="CallStack.CallContext" /> instance onto the stack
        ''' </summary>
        Friend Function Push(ByVal id As String, ByVal args As TermCollection) As CallContext
            Dim context As New CallContext(id, args)
            Value.Push(context)
            Return context
        End Function

        ''' <summary>
        ''' Pops the current <see cref="CallStack.CallContext" /> instance from the stack
        ''' </summary>
        Friend Function Pop() As CallContext
            ' Stack.Pop throws InvalidOperationException when nothing was pushed.
            Return Value.Pop
        End Function

        ''' <summary>
        ''' Retrieves the value of the argument <c>id</c> belonging to the current call
        ''' </summary>
        Friend Function GetArg(ByVal node As TreeNode, ByVal id As String) As Term

            Dim callID As String = Nothing
            Dim argID As String = id

            ' "call:arg" names the call to search; only the first two fields are used, e.g.
            ' "outer:x" gives call "outer" and argument "x".
            Dim fields() As String = id.Split(":"c)
            If (fields.Length > 1) Then
                callID = fields(0)
                argID = fields(1)
            End If

            Dim callctx As CallContext = GetCallContext(node, callID)
            If (callctx Is Nothing) Then Return Nothing

            Return callctx.Args(argID)
        End Function

        Private Function GetCallContext(ByVal node As TreeNode, ByVal id As String) As CallContext

            ' IsValueCreated is tested first so a lookup never allocates the stack.
            If Not IsValueCreated OrElse Value.Count = 0 Then
                Throw New RuleException(node, My.Resources.ERR_ARG_STACK_EMPTY)
            End If

            Dim ctx As CallContext = Nothing

            If String.IsNullOrWhiteSpace(id) Then
                ctx = Value.Peek()
            Else
                ' Stack enumeration runs top to bottom, so the innermost call with a matching id
                ' wins; the comparison is case-sensitive.
                For Each c As CallContext In Value
                    If c.ID.Equals(id) Then
                        ctx = c
                        Exit For
                    End If
                Next
            End If

            If ctx Is Nothing Then
                Throw New RuleException(node, My.Resources.ERR_ARG_STACK_NOT_FOUND, id)
            End If

            Return ctx
        End Function

    End Class
End Namespace
