Imports Sydatra.Rules.Internals

Namespace Library

    'SCOPE
    Friend NotInheritable Class ScopeBlock : Inherits ActionBase

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' The block's result is returned as is, with no ConsumeBreak as in when and repeat.
            Return ctx.ExecuteScope(False, Function() ctx.ExecuteBlock(Me.Node))
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("scope", 0, 0, 0, Int32.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As [Action]
                Return New ScopeBlock(node)
            End Function
        End Class
    End Class

    'when
    '[CONDITIONAL BLOCK]
    'Basically, an if statement.
    'condition	[condition]	BOOLEAN	Conditional. Note that this term can by omitted for an "else" condition. This is allowed only if this is the next statement is when/default, or this is the last statement in a rule.
    Friend NotInheritable Class WhenBlock : Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            ' An undefined (null) condition is treated as false, so the block is skipped.
            Dim condition As Nullable(Of Boolean) = Me.Node.SubTerms(0).GetBoolean(ctx)
            If condition.HasValue AndAlso condition.Value = True Then
                Return ConsumeBreak(ctx.ExecuteBlock(Me.Node))
            End If

            ' A false or null condition returns Continue, so the following actions still run.
            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("when", 1, 1, 1, Int32.MaxValue)
                Me.RegisterLocalTerm("condition", Nothing)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As [Action]
                Return New WhenBlock(node)
            End Function
        End Class
    End Class

    'repeat
    '[REPEAT BLOCK]
    'Executes the block until the condition is true.
    'until	[until]	BOOLEAN	Condition checked after each pass through the block.
    Friend NotInheritable Class Repeat : Inherits ActionBase

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim untilTerm As Term = Me.Node.SubTerms(0)
            Dim condition As Nullable(Of Boolean)

            ' The block always runs at least once; until is checked only after a pass.
            Do
                Dim result As Control = ctx.ExecuteBlock(Me.Node)
                ' Any result other than Continue ends the loop at once, skipping the until check.
                If result <> Control.Continue Then
                    Return ConsumeBreak(result)
                End If
                ' Only a true value ends the loop; false or null repeats it, so an until that
                ' never becomes true never stops.
                condition = untilTerm.GetBoolean(ctx)
            Loop While Not condition.HasValue OrElse Not condition.Value

            Return Control.Continue
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("repeat", 1, 1, 1, Int32.MaxValue)
                Me.RegisterLocalTerm("until", Nothing)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As [Action]
                Return New Repeat(node)
            End Function
        End Class
    End Class
End Namespace
