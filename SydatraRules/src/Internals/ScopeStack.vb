' Holds a permanent global scope plus a stack of nested scopes. A lookup gets the innermost scope
' unless the node is marked global or no scope has been pushed, and in those cases it gets the
' global scope. The stack also counts how many closed scopes are open, so each new scope knows
' whether it lies inside a closed one. Enumeration yields the pushed scopes from innermost to
' outermost.
Namespace Internals

    ''' <summary>
    ''' Maintains a stack of <see cref="Scope" /> instances for use by locally
    ''' defined actions.
    ''' </summary>
    Friend NotInheritable Class ScopeStack
        Implements IEnumerable(Of Scope)

        Private ReadOnly Context As Context
        Private ReadOnly Stack As New Stack(Of Scope)
        ''' <summary>
        ''' Counts the closed scopes currently on the stack; Push and Pop change it only for closed
        ''' scopes.
        ''' </summary>
        Private NestedDepth As Integer
        Friend ReadOnly Property GlobalScope As Scope

        Friend Sub New(ByVal ctx As Context)
            Me.Context = ctx
            Me.GlobalScope = New Scope(ctx, True, False)
        End Sub

        Friend Function GetScope(ByVal node As TreeNode) As Scope
            If Not node.IsGlobal() AndAlso Me.Peek() IsNot Nothing Then
                Return Me.Peek()
            End If
            Return Me.GlobalScope
        End Function

        Friend Function IsGlobal(ByVal node As TreeNode) As Boolean
            If Not node.IsGlobal AndAlso Me.Peek() IsNot Nothing Then
                Return False
            End If
            Return True
        End Function

        Friend Sub Push(ByVal isClosed As Boolean)
            If isClosed Then Me.NestedDepth += 1
            ' The third argument is True when this scope or any enclosing scope is closed; for
            ' example, an open scope pushed inside a closed one gets True.
            Me.Stack.Push(New Scope(Me.Context, isClosed, Me.NestedDepth > 0))
        End Sub

        Friend Sub Pop()
            ' Calls must match Push; popping an empty stack throws InvalidOperationException.
            If Me.Stack.Pop().IsClosed Then Me.NestedDepth -= 1
        End Sub

        Friend Function Peek() As Scope
            If Me.Stack.Count = 0 Then Return Nothing
            Return Me.Stack.Peek()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.IEnumerable_of_GetEnumerator()
        End Function

        Private Function IEnumerable_of_GetEnumerator() As IEnumerator(Of Scope) Implements IEnumerable(Of Scope).GetEnumerator
            ' Stack enumerates from the top, so the innermost scope comes first; GlobalScope is
            ' not included.
            Return Me.Stack.GetEnumerator()
        End Function
    End Class
End Namespace
