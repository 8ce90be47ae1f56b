' Writes a formatted line of text to the process console. Execute formats the node's sub-terms
' through the context and prints a blank line when formatting yields Nothing. The factory marks
' the action as restricted.
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class Echo
        Inherits ActionBase

        ' Constructor.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Write a line of text to the system console.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The If fallback keeps Nothing away from WriteLine, so a node with no text still
            ' prints an empty line.
            Console.WriteLine(If(ctx.Format(Node, Node.SubTerms), String.Empty))
            Return Control.Continue
        End Function

        ' Factory for creating this type of action.
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("echo", 0, Int32.MaxValue)
                IsRestricted = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New Echo(node)
            End Function

        End Class

    End Class

End Namespace
