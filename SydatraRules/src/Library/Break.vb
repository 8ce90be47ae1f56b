Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class Break
        Inherits Internals.ActionBase

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' Break is returned rather than thrown. Block and IfThenElse pass it up unchanged,
            ' while While, Switch and proc pass their child results through ConsumeBreak.
            Return Control.Break
        End Function

        ' Action factory.
        ' <break />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory for creating this type of action.
            Friend Sub New()
                MyBase.New("break", 0, 0, 0, 0)
            End Sub

            ' Create the action factory.
            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New Break(node)
            End Function

        End Class

    End Class

End Namespace
