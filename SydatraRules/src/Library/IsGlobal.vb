' Adds the is-global term, a boolean term with no sub-terms. It is True exactly when the top of
' the context's scope stack is Nothing, False otherwise, and never null.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class IsGlobal
		Inherits BooleanTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("is-global", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New IsGlobal(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			If ctx.ScopeStack.Peek IsNot Nothing Then
				Return False
			Else
				Return True
			End If
		End Function
	End Class
End Namespace
