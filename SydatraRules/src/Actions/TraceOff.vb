' Defines the "troff" action, which switches tracing off for the current context and then emits a
' trace record for its own node.
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class TraceOff
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("troff", 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New TraceOff(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' The flag is cleared before Trace is called, so the trace call already sees tracing
            ' disabled.
            ctx.IsTraceEnabled = False
            ctx.Trace(Node)
            Return Control.Continue
        End Function

    End Class ' TraceOff

End Namespace
