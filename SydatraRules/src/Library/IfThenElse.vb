' Runs one of two action blocks depending on a boolean condition. The factory registers a
' condition term and the then and else sub-actions. Execute evaluates the condition once and runs
' the first sub-action when it is true. Otherwise it runs the second sub-action if there is one,
' and it returns the chosen block's control value unchanged.
Imports Sydatra.Rules.My.Resources
Imports Sydatra.Rules.Internals

Namespace Library

    ' If..Then(..Else)
    Friend NotInheritable Class IfThenElse
        Inherits Internals.ActionBase

        ' Create the action for the node.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim result As Control
            ' A condition that evaluates to Nothing is treated like False. An unresolvable
            ' expression therefore takes the else branch, or does nothing when there is no else.
            Dim booleanValue As Boolean? = Node.SubTerms(0).GetBoolean(ctx)
            If booleanValue.HasValue AndAlso booleanValue.Value Then
                ' The branch's control value is passed up as is, with no ConsumeBreak here, so a
                ' Break inside the branch reaches the enclosing construct.
                result = Node.SubActions(0).Execute(ctx)
            ElseIf Node.SubActions.Count > 1 Then
                result = Node.SubActions(1).Execute(ctx)
            Else
                result = Control.Continue
            End If
            Return result
        End Function

        ' Action factory.
        ' <if condition="expression">...</if>
        ' or ...
        ' <if condition="expression">
        '     <then>...</then>
        '     <else>...</else>
        ' </if>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            ' Factory constructor.
            Friend Sub New()
                MyBase.New("if", 1, 1, 1, 2)
                RegisterLocalTerm("condition")
                RegisterLocalAction("then", 0, 0)
                RegisterLocalAction("else", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New IfThenElse(node)
            End Function

        End Class

    End Class

End Namespace
