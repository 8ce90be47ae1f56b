' Defines, looks up and removes named JSON tokens across the Context's scopes, using GetScope and
' GetScopes from ScopeSelector. Define, Undefine, GetDefined and HasDefined act only on the one
' scope chosen for the node. GetToken and IsDefined search the sequence of scopes that GetScopes
' returns, in order. A separate lazily created stack holds "using" roots: ExecuteUsing pushes a
' root, runs the node's sub-actions, and pops the root even when an action fails, while IsUsing
' reports the current root.
Imports Newtonsoft.Json.Linq

Namespace Internals

    ''' <summary>
    ''' Maintains a list of <see cref="JToken" /> instances, which can be accessed
    ''' using their associated string identifiers.
    ''' </summary>
    Friend NotInheritable Class ScopedJTokens
        Inherits ScopeSelector

        ''' <summary>
        ''' False makes the Lazy non-thread-safe, and the stack is only created on the first
        ''' BeginUsing.
        ''' </summary>
        Private ReadOnly Stack As New Lazy(Of Stack(Of JToken))(False)

        Friend Sub New(ByVal ctx As Context)
            MyBase.New(ctx)
        End Sub

        Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal token As JToken)
            Dim scope As Scope = GetScope(node)
            ' Reusing an id in the same scope is an error, but a token with the same name in
            ' another scope does not block it.
            If scope.JTokens.IsDefined(id) Then
                Throw New RuleException(node, My.Resources.ERR_JSON_ALREADY_DEFINED, id)
            End If
            scope.JTokens.Define(id, token)
        End Sub

        Friend Function GetToken(ByVal node As TreeNode, ByVal id As String) As JToken
            Dim token As JToken = Nothing

            For Each scope As Scope In GetScopes(node)
                ' The first scope in GetScopes order that holds the id wins, so it hides any token
                ' with that id further along.
                If scope.JTokens.GetObject(id, token) Then
                    Return token
                End If
            Next

            ' Unlike IsDefined, a lookup with no match is a rule error rather than a False result.
            Throw New RuleException(node, My.Resources.ERR_JSON_NOT_DEFINED, id)
        End Function

        Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
            For Each scope As Scope In GetScopes(node)
                If scope.JTokens.IsDefined(id) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
            GetScope(node).JTokens.Undefine(id)
        End Sub

        Friend Function GetDefined(ByVal node As TreeNode) As String
            Return GetScope(node).JTokens.GetDefined()
        End Function

        Friend Function HasDefined(ByVal node As TreeNode) As Boolean
            Return GetScope(node).JTokens.HasDefined()
        End Function

        Friend Sub BeginUsing(ByVal root As JToken)
            Me.Stack.Value.Push(root)
        End Sub

        Friend Sub EndUsing()
            ' The guard makes an unmatched EndUsing do nothing, instead of creating the stack or
            ' throwing.
            If Me.Stack.IsValueCreated AndAlso Me.Stack.Value.Count > 0 Then
                Me.Stack.Value.Pop()
            End If
        End Sub

        Friend Function ExecuteUsing(ByVal node As TreeNode, ByVal root As JToken) As Control
            Me.BeginUsing(root)
            Try
                Return Me.Context.ExecuteBlock(node)
            Finally
                ' Pops the root even when an action throws, so a later IsUsing does not see a
                ' stale root.
                Me.EndUsing()
            End Try
        End Function

        ''' <summary>
        ''' When this returns False, root keeps whatever value the caller passed in.
        ''' </summary>
        Friend Function IsUsing(ByRef root As JToken) As Boolean
            If Not Me.Stack.IsValueCreated Then
                Return False
            ElseIf Me.Stack.Value.Count = 0 Then
                Return False
            End If
            root = Me.Stack.Value.Peek()
            Return True
        End Function

    End Class
End Namespace
