Imports Sydatra.Rules.Internals

Namespace Library

    ' Action item for the Alert action.
    ' <alert>...</alert>
    Friend NotInheritable Class Alert
        Inherits ActionBase

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' When ctx.Format returns Nothing, the fixed text "Alert!" is added instead, so every
            ' executed alert leaves an entry.
            ctx.Alerts.Add(If(ctx.Format(Node, Node.SubTerms), "Alert!"))
            Return Control.Continue
        End Function

        ' Alert action factory.
        ' <alert>..</alert>|<alert value="..." />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("alert", 0, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New Alert(node)
            End Function

        End Class

    End Class

End Namespace
