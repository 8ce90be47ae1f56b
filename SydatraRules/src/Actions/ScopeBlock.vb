' Runs the node's child action block inside a new scope created by the context, and returns that
' block's control result unchanged.
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Executes its child action in a new scope.
    ''' </summary>
    Friend NotInheritable Class ScopeBlock
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("scope", 0, 0, 0, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New ScopeBlock(node)
            End Function
        End Class

        Friend Sub New(node As TreeNode)
            MyBase.New(node)

        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' Passing the block as a lambda lets ExecuteScope decide when it runs relative to the
            ' new scope. The False argument is interpreted by ExecuteScope.
            Return ctx.ExecuteScope(False, Function() ctx.ExecuteBlock(Me.Node))
        End Function
    End Class
End Namespace
