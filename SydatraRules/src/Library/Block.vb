Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' A block of code.
    Friend NotInheritable Class Block
        Inherits Internals.ActionBase

        ''' <summary>
        ''' This constructor is Friend, while the other actions here use private constructors, so
        ''' code outside the factory can build a block directly.
        ''' </summary>
        Friend Sub New(ByVal node As TreeNode)
            ' Initialize the action.
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The child result is returned as is, without ConsumeBreak. A break or abort inside
            ' the block therefore reaches whichever enclosing action handles it.
            Return ctx.ExecuteBlock(Node)
        End Function

        ' Factory for creating Block actions.
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Constructor to set base name.
            Friend Sub New()
                MyBase.New("block", 0, 0, 0, Int32.MaxValue)
            End Sub

            ' Create the action from the code.
            ' <block name="string">...</block>
            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New Block(node)
            End Function

        End Class

    End Class

End Namespace
