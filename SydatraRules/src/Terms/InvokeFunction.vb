' Calls a named rule function and exposes its result as a term of whichever type the caller
' requests. The function name comes from the node. Evaluation is handed to the context's function
' registry together with the requested typed getter. The term cannot be assigned to.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class InvokeFunction
        Inherits TermProxy

        Private ReadOnly ID As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID
        End Sub

#Region "Term Members"

        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            ' Assignment is rejected, and the error names the term's keyword.
            Throw New RuleException(Me.Node, My.Resources.Resources.ERR_TERM_NOT_ASSIGNABLE, Me.Keyword)
        End Sub

#End Region

#Region "TermProxy Members"

        Protected Overrides Function GetTarget(ctx As Context) As Term
            ' There is no fixed target term, because evaluation goes through the Invoke override
            ' below; a direct call throws.
            Throw New NotSupportedException
        End Function

        Protected Overrides Function Invoke(Of T)(ctx As Context, op As Func(Of Term, T)) As T
            ' op selects the wanted result from a Term, such as its Integer value. Evaluate
            ' receives it together with the node and the function ID.
            Return ctx.Functions.Evaluate(Of T)(Me.Node, Me.ID, op)
        End Function

#End Region

#Region "Factory"

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Any number of sub-terms is accepted. The keyword arg is registered as local to
                ' this term through the shared ArgTerm factory instance.
                MyBase.New("func", 0, Integer.MaxValue)
                MyBase.RegisterLocalTerm("arg", ArgTerm.Factory.Instance)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New InvokeFunction(node)
            End Function
        End Class

#End Region

    End Class

End Namespace
