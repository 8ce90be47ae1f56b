' Turns rule tracing on for a "tron" node and off for any other keyword that reaches it, such as
' "troff", and then passes the node to the context's trace.
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class Trace
        Inherits ActionBase

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' The comparison is ordinal and case-sensitive, so any keyword other than exactly
            ' "tron" switches tracing off.
            ctx.IsTraceEnabled = Node.Keyword.Equals("tron")
            ctx.Trace(Node)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("tron", {"troff"}, 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Trace(node)
            End Function

        End Class

    End Class

End Namespace
