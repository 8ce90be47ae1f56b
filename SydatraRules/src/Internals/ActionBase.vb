Namespace Internals

    ''' <summary>
    ''' Base of the library's actions. Execute traces the action when tracing is on and wraps any
    ''' error other than a RuleException with the action's script position; an action that does
    ''' not override Execute does nothing and continues.
    ''' </summary>
    Public MustInherit Class ActionBase
        Implements Action

        Protected Sub New(node As TreeNode)
            _Node = node
        End Sub

        Public ReadOnly Property Node As TreeNode Implements Action.Node

        Public ReadOnly Property Keyword As String Implements Action.Keyword
            Get
                Return Node.Keyword
            End Get
        End Property

        Private Function ExecuteAction(ctx As Context) As Control Implements Action.Execute
            ctx.Trace(Node)
            Try
                Return Execute(ctx)
            Catch ex As RuleException
                Throw
            Catch ex As Exception
                Throw New RuleException(Node, ex, "{0}: {1}", Keyword, ex.Message)
            End Try
        End Function

        Protected Overridable Function Execute(ctx As Context) As Control
            Return Control.Continue
        End Function

        ''' <summary>
        ''' A loop or call ends a Break here, so it does not reach the enclosing sequence.
        ''' </summary>
        Protected Shared Function ConsumeBreak(result As Control) As Control
            If result = Control.Break Then Return Control.Continue
            Return result
        End Function

    End Class

End Namespace
