' Rule term that calls a function by the ID on its node, delegating evaluation to the context's
' function registry. Its factory registers "arg" as a local term for the call's sub-terms. The
' term can be read but not assigned.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class InvokeFunction
    Inherits TermProxy

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("func", 0, Integer.MaxValue)
            RegisterLocalTerm("arg", ArgTerm.Factory.Instance)
            OnlyLocalTerms = True
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New InvokeFunction(node)
        End Function

    End Class

    Private ReadOnly ID As String

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
        ID = node.GetID
    End Sub

    Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
        ' Assigning to a function call is rejected with a RuleException that names this term's
        ' keyword.
        Throw New RuleException(Node, My.Resources.ERR_TERM_NOT_ASSIGNABLE, Keyword)
    End Sub

    Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
        ' There is no fixed target term; reads are served by the overridden Invoke below.
        Throw New NotSupportedException
    End Function

    Protected Overrides Function Invoke(Of T)(ByVal ctx As Context, ByVal op As Func(Of Term, T)) As T
        ' Passes the node, the ID and the caller's typed operation to ctx.Functions.Evaluate,
        ' which produces the result of type T.
        Return ctx.Functions.Evaluate(Node, ID, op)
    End Function

End Class
End Namespace
