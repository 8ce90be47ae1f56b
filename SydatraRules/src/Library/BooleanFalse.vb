' Adds the false constant, a boolean term with no sub-terms whose value is always False and never
' null, whatever the context.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class BooleanFalse
		Inherits BooleanTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("false", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New BooleanFalse(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Return False
		End Function
	End Class
End Namespace
