Imports Sydatra.Rules.Internals

Namespace Library

    ' <tron /> | <trace-on />
    Friend NotInheritable Class TraceOn
        Inherits ActionBase

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The flag is set before ctx.Trace is called, so that call already sees tracing
            ' enabled, whatever the state was before.
            ctx.IsTraceEnabled = True
            ctx.Trace(Node)
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory for creating this type of action.
            Friend Sub New()
                MyBase.New("tron", New String() {"trace-on"})
            End Sub

            ' Create the action factory.
            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New TraceOn(node)
            End Function

        End Class

    End Class

End Namespace
