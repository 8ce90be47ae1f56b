' Repeats a block while a boolean condition holds. Execute evaluates the condition term before
' each pass and runs the node's block through the context. It stops on the first False or Nothing
' condition, or on the first result other than Continue.
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' While(..)..Do..
    Friend NotInheritable Class [While]
        Inherits Internals.ActionBase

        ' Create the action for the node.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim conditionTerm As Term = Node.SubTerms(0)
            Dim booleanValue As Boolean? = conditionTerm.GetBoolean(ctx)
            ' A Nothing condition ends the loop just like False, so an undefined condition means
            ' zero passes.
            While booleanValue.HasValue AndAlso booleanValue.Value
                Dim result As Control = ctx.ExecuteBlock(Node)
                If result <> Control.Continue Then
                    ' Any other control value leaves the loop, and that value is returned through
                    ' ConsumeBreak.
                    Return ConsumeBreak(result)
                End If
                ' The condition is evaluated again after each pass, so the body must change
                ' something the condition depends on, or the loop never ends.
                booleanValue = conditionTerm.GetBoolean(ctx)
            End While
            Return Control.Continue
        End Function

        ' Action factory.
        ' <while condition="expression">...</while>
        ' or ...
        ' <while condition="expression">
        '     <do>...</do>
        ' </while>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory constructor.
            Friend Sub New()
                MyBase.New("while", 1, 1, 1, Int32.MaxValue)
                RegisterLocalTerm("condition")
                RegisterLocalAction("do")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New [While](node)
            End Function

        End Class

    End Class

End Namespace
