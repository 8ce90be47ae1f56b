Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ''' <summary>
    ''' Ends the current procedure and rule sheet by returning Control.Abort rather than throwing.
    ''' Block and IfThenElse return child results unchanged, so the value passes up through them.
    ''' </summary>
    Friend NotInheritable Class [Abort]
        Inherits Internals.ActionBase

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' Stops execution of the current procedure and rule sheet.
            Return Control.Abort
        End Function

        ' Action factory.
        ' <abort />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory for creating this type of action.
            Friend Sub New()
                MyBase.New("abort", 0, 0, 0, 0)
            End Sub

            ' Create the action factory.
            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New [Abort](node)
            End Function

        End Class

    End Class

End Namespace
