' Defines the "while" action, which repeatedly runs its child block as long as its single
' condition term evaluates to True.
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class [While]
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("while", 1, 1, 1, Int32.MaxValue)
                RegisterLocalTerm("condition", Nothing)
                RegisterLocalAction("do", Nothing)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New [While](node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim condition As Term = Node.SubTerms(0)
            ' The condition yields a nullable Boolean. Nothing counts as false, so an
            ' indeterminate condition ends the loop.
            Dim valid As Boolean? = condition.GetBoolean(ctx)

            Do While valid.HasValue AndAlso valid.Value
                Dim result As Control = ctx.ExecuteBlock(Node)
                ' Any result other than Continue leaves the loop and goes through ConsumeBreak.
                If result <> Control.Continue Then Return ConsumeBreak(result)
                ' The condition is re-evaluated after each pass, so the block can change the state
                ' it depends on.
                valid = condition.GetBoolean(ctx)
            Loop

            Return Control.Continue
        End Function

    End Class ' While

End Namespace
