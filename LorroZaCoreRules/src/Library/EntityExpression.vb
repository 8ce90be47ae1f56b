' Boolean rule term that evaluates a tag expression against the entity chosen by the rule node.
' The expression text comes either from an "expression" sub-term evaluated on each call, or from a
' named expression found through the node's name. That name is checked once at construction and
' its text is loaded again on each evaluation. Parsed expressions come from ExpressionCache, and
' lookup or syntax failures are raised as RuleException against the node.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    ''' <summary>
    ''' Evaluate the Entity Tree based on a tag expresssion, and return the result.
    ''' </summary>
    Friend NotInheritable Class EntityExpression
        Inherits BooleanTerm

        Private ReadOnly Name As String
        Private ReadOnly ExpressionTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.ExpressionTerm = node.GetTerm("expression", False)
            ' With no expression sub-term, the node's name must resolve to a stored named
            ' expression here, so a bad name fails when the rule is built rather than when it
            ' runs.
            If Me.ExpressionTerm Is Nothing Then Me.Name = Me.GetExpressionName()
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
            If entity Is Nothing Then Return Nothing
            Return Me.GetExpression(ctx).Evaluate(entity)
        End Function

        Private Function GetExpression(ctx As Context) As Expression
            Dim expr As String
            If Me.ExpressionTerm Is Nothing Then
                ' Loads the named expression by its stored name on every evaluation and uses its
                ' text.
                expr = Me.LoadExpression(Me.Name).Text
            Else
                expr = Me.ExpressionTerm.GetString(ctx)
                ' An empty dynamic expression is an error, not a false result.
                If String.IsNullOrWhiteSpace(expr) Then Throw New RuleException(Me.ExpressionTerm.Node, "Expression term must have a value.")
            End If
            Try
                Return ExpressionCache.GetExpression(expr)
            Catch ex As SyntaxException
                ' Parse errors are rethrown against this term's node so that the message points at
                ' the rule using it.
                Throw New RuleException(MyBase.Node, "Syntax error: {0}", ex.Message)
            End Try
        End Function

        Private Function GetExpressionName() As String
            Dim expr As String = MyBase.Node.GetName
            Return Me.LoadExpression(expr).Name
        End Function

        Private Function LoadExpression(name As String) As NamedExpression
            Dim expr = NamedExpression.Load(name)
            If expr Is Nothing Then Throw New RuleException(MyBase.Node, "Expression not found: {0}", name)
            Return expr
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("ent-expression", {"ent-tag-expr"}, 0, 2)
                RegisterStringTerm("depth")
                RegisterStringTerm("expression")
                OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New EntityExpression(node)
            End Function

        End Class

    End Class

End Namespace
