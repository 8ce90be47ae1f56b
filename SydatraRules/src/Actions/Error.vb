' Defines the "error" action, which adds a formatted message to the context's error list. Through
' a configurable result, it can also change control flow.
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class [Error]
        Inherits ActionBase

        Private ReadOnly Result As Control

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("error", 0, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New [Error](node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' Read once from the "result" attribute. When the attribute is absent, the action
            ' defaults to Continue, which records the error without stopping execution.
            Me.Result = node.GetEnum(Of Control)("result", Control.Continue)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' "Error!" is used when Format returns Nothing.
            ctx.Errors.Add(If(ctx.Format(Node, Node.SubTerms), "Error!"))
            Return Result
        End Function

    End Class ' Error

End Namespace
