Imports Sydatra.Rules.Internals

Namespace Library

    ' <troff /> | <trace-off />
    Friend NotInheritable Class TraceOff
        Inherits ActionBase

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The flag is cleared before ctx.Trace is called, so that call already sees tracing
            ' disabled.
            ctx.IsTraceEnabled = False
            ctx.Trace(Node)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory for creating this type of action.
            Friend Sub New()
                MyBase.New("troff", New String() {"trace-off"})
            End Sub

            ' Create the action factory.
            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New TraceOff(node)
            End Function

        End Class

    End Class

End Namespace
