' Evaluates a boolean expression against the current entity. The expression is either named, and
' looked up through NamedExpression, or written inline as the node's text. Both forms are checked
' when the term is built, so an unknown name or a syntax error raises a RuleException at
' construction. At evaluation the text is fetched again through ExpressionCache, and a named
' expression is reloaded on each call.
Imports Sydatra.Core
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Tags

Namespace Terms

	Friend NotInheritable Class EntityExpression
		Inherits BooleanTerm

		''' <summary>
		''' Only one of Name or Text is set, depending on whether the node has a name.
		''' </summary>
		Private ReadOnly Name As String
		Private ReadOnly Text As String

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			If node.HasName() Then
				Me.Name = Me.GetExpressionName()
			Else
				Me.Text = Me.GetExpressionText()
			End If
		End Sub

		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			Return Me.GetExpression().Evaluate(entity)
		End Function

		Private Function GetExpression() As Expression
			Dim exprText = Me.Text

			If Me.Name IsNot Nothing Then
				exprText = Me.LoadExpression(Me.Name).Text
			End If

			Try
				Return ExpressionCache.GetExpression(exprText)
			Catch ex As SyntaxException
				Throw New RuleException(Me.Node, "Syntax error: {0}", ex.Message)
			End Try
		End Function

		''' <summary>
		''' Loads the named expression at construction so that a missing name fails early. The
		''' stored name is the one the loaded expression reports.
		''' </summary>
		Private Function GetExpressionName() As String
			Dim exprName = Me.Node.GetName()

			Return Me.LoadExpression(exprName).Name
		End Function

		Private Function GetExpressionText() As String
			Dim exprText = Me.Node.GetStringValue().Trim()

			Try
				ExpressionCache.GetExpression(exprText)
			Catch ex As SyntaxException
				Throw New RuleException(Me.Node, "Syntax error: {0}", ex.Message)
			End Try

			Return exprText
		End Function

		Private Function LoadExpression(ByVal exprName As String) As NamedExpression
			Dim expr = NamedExpression.Load(exprName)

			If expr Is Nothing Then
				Throw New RuleException(Me.Node, "Expression not found: {0}", exprName)
			End If

			Return expr
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("ent-tag-expr", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New EntityExpression(node)
			End Function
		End Class


	End Class

End Namespace
