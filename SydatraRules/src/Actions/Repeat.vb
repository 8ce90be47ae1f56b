Imports Sydatra.Rules.Internals


Namespace Actions
    ''' <summary>
    ''' Repeats execution of the contained sub-block of actions until one of the specified
    ''' terms becomes TRUE.
    ''' Termination condition is only evaluated after each loop, so this action guarantees
    ''' execution of the sub-block at least once. 
    ''' </summary>
    Friend NotInheritable Class [Repeat]
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                ' The "until" term becomes SubTerms(0) and serves as the loop condition.
                MyBase.New("repeat", 1, 1, 1, Integer.MaxValue)
                Me.RegisterLocalTerm("until")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New [Repeat](node)
            End Function
        End Class

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim c As Control
            ' The first sub-term is only evaluated as the condition. The block is what runs on
            ' each pass.
            Dim t As Term = Me.Node.SubTerms(0)
            Dim b As Boolean?

            Do
                c = ctx.ExecuteBlock(Me.Node)

                ' Any non-Continue result leaves the loop at once, before the condition is
                ' checked. ConsumeBreak decides what is passed upward.
                If (c <> Control.Continue) Then
                    Return ConsumeBreak(c)
                End If

                b = t.GetBoolean(ctx)
            Loop Until (b.HasValue AndAlso b.Value)

            Return Internals.Control.Continue
        End Function

    End Class


End Namespace
