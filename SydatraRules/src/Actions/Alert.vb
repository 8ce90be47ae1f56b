' Defines the "alert" rule action, which records a formatted message in the context's alert list
' and lets execution continue. Its nested factory builds one Alert for each tree node.
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class Alert
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("alert", 0, Int32.MaxValue, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Alert(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' If Format returns Nothing, the fixed text "Alert!" is recorded instead, so every run
            ' still adds one entry.
            ctx.Alerts.Add(If(ctx.Format(Node, Node.SubTerms), "Alert!"))
            Return Control.Continue
        End Function

    End Class ' Alert

End Namespace
