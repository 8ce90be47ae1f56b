Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ''' <summary>
    ''' Accepts a nop tag and has no Execute override, so the default ActionBase behaviour is all it
    ''' does.
    ''' </summary>
    Friend NotInheritable Class NOP
        Inherits Internals.ActionBase

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Factory for creating this type of action.
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory for creating this type of action.
            Friend Sub New()
                MyBase.New("nop", 0, 0, 0, 0)
            End Sub

            ' Create the action factory.
            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New [NOP](node)
            End Function

        End Class

    End Class

End Namespace
