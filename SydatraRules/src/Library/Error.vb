Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class [Error]
        Inherits ActionBase

        ' Control value to return.
        Private ReadOnly Result As Control

        ' Constructor.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' The result attribute names a Control value, for example result="Abort" to stop the
            ' sheet after recording the error. Without it, execution continues.
            Result = node.GetEnum(Of Control)("result", Global.Sydatra.Rules.Internals.Control.Continue)
        End Sub

        ' Add a string to the list of errors.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' When Format returns Nothing, "Error!" is recorded so the entry is never empty.
            ctx.Errors.Add(If(ctx.Format(Node, Node.SubTerms), "Error!"))
            Return Result
        End Function

        ' Factory for creating this type of action.
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("error", 0, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New [Error](node)
            End Function

        End Class

    End Class

End Namespace
