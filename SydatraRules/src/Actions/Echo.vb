' Defines the "echo" action, which writes its formatted subterms as a single line to the console
' and always returns Continue.
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class Echo
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("echo", 0, Int32.MaxValue, 0, 0)
                IsRestricted = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New Echo(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' A Nothing result from Format prints an empty line rather than skipping output.
            Console.WriteLine(If(ctx.Format(Node, Node.SubTerms), String.Empty))
            Return Control.Continue
        End Function

    End Class ' Echo

End Namespace
